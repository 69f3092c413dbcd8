' Gathers details about Windows hosts for reporting: an OS code from version numbers and
' server-type bits, IP addresses through WMI, account names from SIDs, processor architecture from
' the remote registry, and group-scope labels. Most functions log failures through WriteToLog and
' return a neutral value; the two that take varErrorInfo also fill it with a two-element array of
' error number and description. GetProcessInfo fills a ProcessDetailInfo that
' UpdateBackGroundWorker passes to a BackgroundWorker as progress, with Percentage supplying the
' number. GetSelectedComputerinDomains clears one domain's rows in tblServers in the MDB or SQL
' store and repopulates them when none remain.
Imports IxtaVik
Imports System.DirectoryServices
Imports System.Management
Imports ARKWECommon
Imports ARKWECommon.ADConnectionManager
Imports ARKWECommon.mGlob
Imports ARKWECommon.Utilities
Imports ARKWECommon.RegistryMod
Imports System.IO
Imports System.Net
Imports System.ServiceProcess
Imports System.DirectoryServices.AccountManagement
Imports System.Runtime.InteropServices

Partial Module mFunctions

    ''' <summary>
    ''' Bit flags in the layout of SERVER_INFO_101.sv101_type, combined with Or; for example
    ''' &amp;H1003 is Workstation Or Server Or NT_2K_XP (&amp;H1 + &amp;H2 + &amp;H1000). Test
    ''' membership with And, since one value can carry several bits.
    ''' </summary>
    <Flags()> Public Enum ServerType
        'http://msdn.microsoft.com/library/default.asp?url=/library/en-us/netmgmt/netmgmt/server_info_101.asp
        Workstation = &H1
        Server = &H2
        SQLServer = &H4
        DomainController = &H8
        BackupDomainController = &H10
        TimeSource = &H20
        AppleFileProtocolServer = &H40
        NovellServer = &H80
        DomainMember = &H100
        PrintServer = &H200
        DialinServer = &H400
        UnixOrXenix = &H800
        NT_2K_XP = &H1000
        WinForWorkgroups = &H2000
        ServerFilePrintForNetware = &H4000
        ServerNT = &H8000
        PotentialBrowser = &H10000
        BackupBrowser = &H20000
        MasterBrowser = &H40000
        DomainMaster = &H80000
        ServerOSF = &H100000
        ServerVMS = &H200000
        Windows95OrHigher = &H400000
        DFSRoot = &H800000
        ClusterNode = &H1000000
        TerminalServer = &H2000000
        ClusterVirtualServer = &H4000000
        LocalListOnly = &H40000000
    End Enum

    ''' <summary>
    ''' Sequential layout with LPTStr strings mirrors the native SERVER_INFO_101 record, so field
    ''' order and types must not change or marshalled values land in the wrong fields; sv101_type
    ''' carries ServerType bits.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SERVER_INFO_101
        Public sv101_platform_id As Integer
        <MarshalAs(UnmanagedType.LPTStr)> Public sv101_name As String
        Public sv101_version_major As Integer
        Public sv101_version_minor As Integer
        Public sv101_type As Integer
        <MarshalAs(UnmanagedType.LPTStr)> Public sv101_comment As String ' Max 64K = 65535
    End Structure

    ''' <summary>
    ''' Clears the output, then asks GetRegistryValueName for the entry named strLocaleID under
    ''' REGISTRY_KEY_LOCALE_ID_INFO in HKLM; the Boolean result and display name come straight from
    ''' that call. On a raised error it logs, replaces varErrorInfo with number and description, and
    ''' returns False.
    ''' </summary>
    Public Function GetDisplayNameofLocaleID(strTargetHostName As String, strUserName As String, strPassword As String, strLocaleID As String, ByRef strLocaleDisplayName As String, ByRef varErrorInfo As Object) As Boolean

        On Error GoTo ErrorHandler
        Dim blnSuccess As Boolean
        strLocaleDisplayName = Nothing
        blnSuccess = GetRegistryValueName(strTargetHostName, strUserName, strPassword, &H80000002, REGISTRY_KEY_LOCALE_ID_INFO, strLocaleID, strLocaleDisplayName, varErrorInfo)
ExitHere:
        GetDisplayNameofLocaleID = blnSuccess
        Exit Function
ErrorHandler:
        Dim lngErrNumber As Integer, strErrDescription As String
        lngErrNumber = Err.Number
        strErrDescription = Err.Description
        WriteToLog(lngErrNumber, strErrDescription, "DataCom-mFunctions", "GetDisplayNameofLocaleID")
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lngErrNumber
        varErrorInfo(1) = strErrDescription
        blnSuccess = False
        Resume ExitHere
    End Function

    ''' <summary>
    ''' Maps major and minor version plus ServerType bits to a numeric OS code, returning 0 when
    ''' nothing matches. The bits tested are &amp;H8000 ServerNT, &amp;H8 DomainController, &amp;H10
    ''' BackupDomainController and &amp;H2 Server; any of the first three selects the server code,
    ''' and otherwise &amp;H2 selects the client code where one exists.
    ''' </summary>
    Public Function GetOSType(majorversion As Integer, minorversion As Integer, ostype As Integer) As String

        Dim Value As Integer = 0

        Try
            Select Case majorversion
                Case 5
                    Select Case minorversion
                        Case 0
                            Dim lReturn As Integer, lReturn8 As Integer, lReturn16 As Integer, lReturn2 As Integer
                            lReturn = ostype And &H8000 'HEX(32768) = BIN(1000000000000000) server #Win2K
                            lReturn8 = ostype And &H8 'HEX(8) = BIN(1000) Windows 2000 Datacenter Server
                            lReturn16 = ostype And &H10 'HEX(16) = BIN(10000) Windows 2000 Advanced Server
                            lReturn2 = ostype And &H2 'HEX(2) = BIN(10) workstation #Win2K
                            ' Example: 5.0 with ostype &H8003 has the &H8000 bit and gives 4;
                            ' &H1003 lacks &H8000, &H8 and &H10 but has &H2 and gives 8; &H1
                            ' matches neither and stays 0.
                            If lReturn > 0 Or lReturn8 > 0 Or lReturn16 > 0 Then

                                Value = 4
                                ' Exit Select leaves only the inner Select; the outer case has
                                ' nothing after it, so control goes straight to Return Value.
                                Exit Select
                            ElseIf lReturn2 > 0 Then
                                Value = 8
                                Exit Select
                            End If

                        ' For 5.1 only the &H2 bit is checked, so an ostype with that bit gives 16
                        ' and any other stays 0.
                        Case 1
                            Dim lReturn2 As Integer
                            lReturn2 = ostype And &H2
                            If lReturn2 > 0 Then
                                Value = 16
                                Exit Select
                            End If
                        ' 5.2 has no client branch: without one of the three server bits the
                        ' result stays 0.
                        Case 2
                            Dim lReturn As Integer, lReturn8 As Integer, lReturn16 As Integer
                            lReturn = ostype And &H8000 'HEX(32768) = BIN(1000000000000000) Windows 2003 Server
                            lReturn8 = ostype And &H8 'HEX(8) = BIN(1000) Windows 2000 Datacenter Server
                            lReturn16 = ostype And &H10 'HEX(16) = BIN(10000) Windows 2000 Advanced Server
                            If lReturn > 0 Or lReturn8 > 0 Or lReturn16 > 0 Then
                                Value = OS_TYPE_WINDOWS_2003_SERVER
                                Exit Select
                            End If

                    End Select

                Case 6
                    ' Declared once for all the minor versions below, each of which recomputes
                    ' them before use.
                    Dim lReturn As Integer, lReturn8 As Integer, lReturn16 As Integer, lReturn2 As Integer
                    Select Case minorversion
                        Case 0
                            lReturn = ostype And &H8000 'HEX(32768) = BIN(1000000000000000) server  #Win2008
                            lReturn8 = ostype And &H8 'HEX(8) = BIN(1000) Windows 2000 Datacenter Server
                            lReturn16 = ostype And &H10 'HEX(16) = BIN(10000) Windows 2000 Advanced Server
                            lReturn2 = ostype And &H2 'HEX(2) = BIN(10) workstation #Win2K

                            If lReturn > 0 Or lReturn8 > 0 Or lReturn16 > 0 Then
                                Value = OS_TYPE_WINDOWS_2008_SERVER
                                Exit Select
                            ElseIf lReturn2 > 0 Then
                                Value = OS_TYPE_WINDOWS_VISTA
                                Exit Select
                            End If
                        Case 1
                            lReturn = ostype And &H8000 'HEX(32768) = BIN(1000000000000000) server  #Win2008
                            lReturn8 = ostype And &H8 'HEX(8) = BIN(1000) Windows 2000 Datacenter Server
                            lReturn16 = ostype And &H10 'HEX(16) = BIN(10000) Windows 2000 Advanced Server
                            lReturn2 = ostype And &H2 'HEX(2) = BIN(10) workstation #Win2K

                            If lReturn > 0 Or lReturn8 > 0 Or lReturn16 > 0 Then
                                Value = OS_TYPE_WINDOWS_2008_SERVER_R2
                                Exit Select
                            ElseIf lReturn2 > 0 Then
                                Value = 256
                                Exit Select
                            End If

                        Case 2
                            lReturn = ostype And &H8000 'HEX(32768) = BIN(1000000000000000) server  #Win2008
                            lReturn8 = ostype And &H8 'HEX(8) = BIN(1000) Windows 2000 Datacenter Server
                            lReturn16 = ostype And &H10 'HEX(16) = BIN(10000) Windows 2000 Advanced Server
                            lReturn2 = ostype And &H2 'HEX(2) = BIN(10) workstation #Win2K

                            If lReturn > 0 Or lReturn8 > 0 Or lReturn16 > 0 Then
                                Value = OS_TYPE_WINDOWS_SERVER_2012
                                Exit Select
                            ElseIf lReturn2 > 0 Then
                                Value = OS_TYPE_WINDOWS_8
                                Exit Select
                            End If
                        ' Minor versions above 2 here, and major versions other than 5 and 6, fall
                        ' through and return 0.
                        Case Else
                            Exit Select
                    End Select
            End Select
        Catch ex As Exception
            ' Logs and still returns whatever Value held, 0 if no case had matched.
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetOSType")
        End Try
        Return Value
    End Function

    ''' <summary>
    ''' Opens root\cimv2 on the target through WMIOpenObjectEx, queries the IP-enabled adapter with
    ''' the given Index and appends every address of each returned item to astrIPAddresses.
    ''' iNumIPAddresses receives the last index used, not a count: two addresses give 1, none gives
    ''' -1. Returns False when the connection fails, the query returns no items, or an error is
    ''' raised.
    ''' </summary>
    Public Function GetIPAddressOfComputer(strTargetHostName As String, _
                                strUserName As String, strPassword As String, _
                                lngAdapterIndex As Integer, _
                                ByRef astrIPAddresses() As String, _
                                ByRef iNumIPAddresses As Short, _
                                ByRef varErrorInfo As Object, _
                                Optional blnCancelbtnClicked As Boolean = False) As Boolean

        On Error GoTo ErrorHandler
        Dim blnSuccess As Boolean
        Dim strErrDescription As String
        Dim lngErrNumber As Integer
        Dim i As Short
        Dim j As Short
        Dim objWMIService As Object
        Dim objItems As Object
        Dim objItem As Object
        Dim strQuery As String

        objWMIService = Nothing
        ' Starting at -1 puts the first address at index 0, and the same value becomes
        ' iNumIPAddresses if nothing is found.
        i = -1
        iNumIPAddresses = -1
        blnSuccess = False
        ' Any array passed in is discarded so results from an earlier call are not mixed in.
        If Not IsNothing(astrIPAddresses) Then
            Erase astrIPAddresses
        End If

        If WMIOpenObjectEx(strTargetHostName, "root\cimv2", strUserName, strPassword, objWMIService, varErrorInfo) Then

            ' The query to be performed
            strQuery = "SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = True AND Index = " & lngAdapterIndex
            ' The index is concatenated as a number; filtering on Index limits results to one
            ' adapter, though its IPAddress array can hold several addresses, such as an IPv4 and
            ' an IPv6 one.
            objItems = objWMIService.ExecQuery(strQuery)

            If Not objItems Is Nothing Then
                If objItems.Count > 0 Then

                    For Each objItem In objItems
                        ' blnCancelbtnClicked is passed by value, so it keeps the caller's value
                        ' for the whole loop; True exits at the first item, leaving the array
                        ' empty while still reporting success.
                        If blnCancelbtnClicked = False Then
                            ' WMI returns Null for IPAddress when an adapter has no address, so
                            ' such items are skipped.
                            If Not IsDBNull(objItem.IPAddress) Then
                                For j = LBound(objItem.IPAddress) To UBound(objItem.IPAddress)
                                    i = i + 1
                                    ' The first address creates the array; later ones grow it by
                                    ' one with Preserve, keeping earlier entries. Example:
                                    ' addresses A and B make i 0 then 1, and the array holds both.
                                    If i = 0 Then
                                        ReDim astrIPAddresses(i)
                                    Else
                                        ReDim Preserve astrIPAddresses(i)
                                    End If
                                    astrIPAddresses(i) = objItem.IPAddress(j)
                                Next j
                            End If
                        Else
                            Exit For
                        End If
                    Next objItem

                    ' Set even when every item had a Null IPAddress, in which case the array stays
                    ' empty and i stays -1.
                    blnSuccess = True
                Else
                    blnSuccess = False

                    ReDim varErrorInfo(1)
                    varErrorInfo(0) = -1
                    varErrorInfo(1) = "No Network Adapter Configuration information available or WMI returned an error."
                End If
            End If
        End If

' Reached on both the normal and the error path, so iNumIPAddresses reflects whatever was gathered
' before any error.
ExitHere:
        iNumIPAddresses = i
        GetIPAddressOfComputer = blnSuccess
        objWMIService = Nothing
        objItems = Nothing
        Exit Function

ErrorHandler:
        lngErrNumber = Err.Number
        strErrDescription = Err.Description
        WriteToLog(lngErrNumber, strErrDescription, "DataCom-mFunctions", "GetIPAddressOfComputer")
        ReDim varErrorInfo(1)
        varErrorInfo(0) = lngErrNumber
        varErrorInfo(1) = strErrDescription
        blnSuccess = False
        Resume ExitHere
    End Function

    ''' <summary>
    ''' Converts a SID to DOMAIN\name form by calling LookupAccountSid twice: the first call with
    ''' zero sizes only reports the buffer lengths needed, and the second fills buffers built from
    ''' those lengths. Returns True on success; on an exception it logs and returns False with
    ''' username left empty. Type receives the label for the account-use code via GetSidUsage.
    ''' </summary>
    Public Function TranslateAccountSid(sid As System.Security.Principal.SecurityIdentifier, systemname As String, ByRef username As String, ByRef Type As String) As Boolean

        Dim nNameSize As Integer
        Dim nDomainSize As Integer
        Dim sName As String = String.Empty
        Dim sDomain As String = String.Empty
        Dim bReturn As Long
        ' 101 bytes, more than the largest SID binary form of 68 bytes; GetBinaryForm writes it
        ' from offset 0.
        Dim bSid(100) As Byte
        Dim nError As Long
        Dim sAccountName As String = ""

        bReturn = 0
        nNameSize = 0
        nDomainSize = 0
        Try
            username = ""

            sid.GetBinaryForm(bSid, 0)
            bReturn = LookupAccountSid(systemname, bSid, sName, nNameSize, sDomain, nDomainSize, nError)

            ' Buffers are one character longer than the reported sizes; after the second call the
            ' sizes hold the name lengths, which the Substring calls below cut to.
            sName = StrDup(nNameSize + 1, " ")
            sDomain = StrDup(nDomainSize + 1, " ")

            'Call lookupaccountsid again to get all the information
            bReturn = LookupAccountSid(systemname, bSid, sName, nNameSize, sDomain, nDomainSize, nError)

            ' Example: domain D and name N give D\N; an empty domain leaves a leading backslash
            ' and the result becomes just N; both empty give an empty string and so the UnKnown
            ' Account label. Replace removes every backslash, not only the leading one.
            sAccountName = sDomain.Substring(0, nDomainSize) & "\" & sName.Substring(0, nNameSize)
            If sAccountName.StartsWith("\") Then
                'CUser is not an account in AD
                sAccountName = Trim(sAccountName.Replace("\", ""))
            End If
            If String.IsNullOrEmpty(sAccountName) Then
                username = "UnKnown Account"
            Else
                username = sAccountName
            End If
            ' nError carries the account-use code from the second lookup, which GetSidUsage turns
            ' into a label.
            GetSidUsage(nError, Type)
            TranslateAccountSid = True
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "TranslateAccountSid")
            sAccountName = ""
        Finally
            sName = Nothing
            sDomain = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Codes follow the Windows SID_NAME_USE values 1 to 9; any other code gives an empty string.
    ''' </summary>
    Public Sub GetSidUsage(iType As Long, ByRef SidType As String)

        Try
            SidType = ""
            Select Case iType
                Case 1
                    SidType = "User"
                Case 2
                    SidType = "Group"
                Case 3
                    SidType = "Domain Sid"
                Case 4
                    SidType = "Alias"
                Case 5
                    SidType = "Well Known Sid"
                Case 6
                    SidType = "Deleted Account"
                Case 7
                    SidType = "Unknown"
                ' Codes 7 and 8 both yield Unknown.
                Case 8
                    SidType = "Unknown"
                Case 9
                    SidType = "Computer"
                Case Else
                    SidType = ""
            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetSidUsage")
        End Try
    End Sub

    ''' <summary>
    ''' Reads PROCESSOR_ARCHITECTURE from the target's HKLM environment key through the remote
    ''' registry, after IsRegistryAccessAllowed confirms access. Returns the raw text, for example
    ''' x86 or AMD64, or an empty string when access is refused or any step throws, as a missing key
    ''' or value does when it is read.
    ''' </summary>
    Public Function GetOSInstallBit(servername As String) As String
        Dim REGKEYS As Microsoft.Win32.RegistryKey
        Dim driveType As String = String.Empty
        Try
            If IsRegistryAccessAllowed(servername, "SYSTEM\CurrentControlSet\Control\Session Manager\Environment", 0) Then
                ' The nested Using blocks dispose both keys, closing the remote connection even
                ' when the read throws.
                Using baseKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenRemoteBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, servername)
                    REGKEYS = baseKey.OpenSubKey("SYSTEM\CurrentControlSet\Control\Session Manager\Environment", False)
                    Using REGKEYS
                        driveType = REGKEYS.GetValue("PROCESSOR_ARCHITECTURE").ToString
                    End Using
                End Using
            End If
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetOSInstallBit")
        End Try
        Return driveType
    End Function

    ''' <summary>
    ''' Matches by exact value, not by bit test. 2, 4 and 8 give Global, Local and Universal; only
    ''' &amp;H80000000 gives Security, because Cases 1, 16 and 32 have empty bodies and VB cases do
    ''' not fall through. Any other value, including a combined one such as &amp;H80000002L, returns
    ''' Nothing.
    ''' </summary>
    Public Function GetLocalGroupScope(groupType As Long) As String

        GetLocalGroupScope = Nothing

        Try
            Select Case groupType
                'Creating in WinXp retuns 2 (This is xp community unless proved otherwise)


                Case 2
                    GetLocalGroupScope = "Global"
                Case 8
                    GetLocalGroupScope = "Universal"
                Case 4
                    GetLocalGroupScope = "Local"
                Case 1
                Case 16
                Case 32
                Case &H80000000L
                    GetLocalGroupScope = "Security"
            End Select
        Catch ex As Exception
            WriteToLog(Err.Number, Err.Description, "DataCom-mFunctions", "GetLocalGroupScope")
        End Try
    End Function

    ''' <summary>
    ''' Turns WorkerReportsProgress on first, because ReportProgress throws
    ''' InvalidOperationException when it is off. The worker's ProgressChanged handler receives
    ''' Percentage as ProgressPercentage and mProcessDetail as UserState.
    ''' </summary>
    Public Sub UpdateBackGroundWorker(ByRef bw As System.ComponentModel.BackgroundWorker, ByRef mProcessDetail As ProcessDetailInfo, Optional ByRef Percentage As Integer = 0)
        bw.WorkerReportsProgress = True
        bw.ReportProgress(Percentage, mProcessDetail)
    End Sub

    ''' <summary>
    ''' The / operator divides as Double, and the result is rounded to Integer on assignment using
    ''' banker's rounding: 1 of 3 gives 33, 2 of 3 gives 67, and 1 of 8 gives 12.5 and so 12. A
    ''' BigCount of 0 yields Infinity or NaN, whose conversion throws, so the Catch returns 0.
    ''' </summary>
    Public Function Percentage(ByRef BigCount As Integer, ByRef SmallCount As Integer) As Integer
        Try
            Percentage = (SmallCount / BigCount) * 100
        Catch
            Percentage = Nothing
        End Try
    End Function

    ''' <summary>
    ''' ByRef lets the copied descriptions and count reach the caller even if ProcessDetailInfo is a
    ''' structure; pass the filled record to UpdateBackGroundWorker to publish it.
    ''' </summary>
    Public Sub GetProcessInfo(ByRef strOverallDescription As String, ByRef strCurrentDescription As String, ByRef blnCancelButtonEnabled As Boolean, ByRef processInfo As ProcessDetailInfo, Optional ByVal lngOverallCount As Long = 0)
        ' gets process info
        processInfo.CurrentProcessInfo = strCurrentDescription
        processInfo.OverAllProcessInfo = strOverallDescription
        processInfo.IsCancelButtonEnabled = blnCancelButtonEnabled
        processInfo.OverAllCount = lngOverallCount
    End Sub

    ''' <summary>
    ''' Refreshes one domain's rows in tblServers: it deletes them, then calls
    ''' GetSelectedComputersInDomain with the DC, Server and Computer filters when no rows for the
    ''' domain remain. Returns True unless an error is raised.
    ''' </summary>
    Public Function GetSelectedComputerinDomains(strDomainName As String, strDatabaseName As String, ReportName As String, TimeStamp As String, DC As Boolean, Server As Boolean, Computer As Boolean) As Boolean
        Dim blnSuccess As Boolean, blnIsTablePresent As Boolean
        Dim objConnComputersInDomain, objRsComputersInDomain As Object
        Dim strSQL, strSQLComputers, strPrefixTableName As String
        Dim varErrorInfo, objStmtComputersInDomain As Object

        On Error GoTo ErrorHandler

        objConnComputersInDomain = Nothing
        objRsComputersInDomain = Nothing
        strSQL = String.Empty
        varErrorInfo = Nothing
        objStmtComputersInDomain = Nothing

        blnSuccess = False
        blnIsTablePresent = False
        GetSelectedComputerinDomains = True
        ' Deleting old data for the table tblServers
        strPrefixTableName = String.Empty

        ' With BackEndDatabase 1 the table name carries a prefix from GetSQLTablesPrefixName, so
        ' the SQL table used depends on ReportName and TimeStamp.
        If ADConnectionManager.BackEndDatabase = 1 Then
            strPrefixTableName = GetSQLTablesPrefixName(ReportName, TimeStamp)
        End If

        ' The delete runs before the HasData check, so the domain's old rows are gone by the time
        ' it looks; backend 0 uses Zap on the MDB table, any other value ZapSQLTable on the
        ' bracketed, prefixed name.
        If ADConnectionManager.BackEndDatabase = 0 Then
            Zap("tblServers", strDatabaseName, "DomainName=" & Quotes(strDomainName))
        Else
            ZapSQLTable("[" & strPrefixTableName & "tblServers]", strDatabaseName, "DomainName=" & Quotes(strDomainName))
        End If

        If ADConnectionManager.BackEndDatabase = 0 Then
            strSQL = "Select * from [tblServers]"
        Else
            If ADConnectionManager.BackEndDatabase = 1 Then
                strSQL = "Select * from [" & GetSQLTablesPrefixName(ReportName, TimeStamp) & "tblServers]"
            End If
        End If

        ' Single quotes are doubled for the SQL literal, so a domain a'b becomes 'a''b';
        ' GetSelectedComputersInDomain receives the base strSQL without this filter.
        strSQLComputers = strSQL & " where DomainName='" & Replace(strDomainName, "'", "''") & "'"
        ' IIf evaluates both branches, so GetSQLDBName runs even for backend 0; the MDB file name
        ' is used there and the SQL database name otherwise.
        Dim strDB As String = IIf(ADConnectionManager.BackEndDatabase = 0, strDatabaseName, GetSQLDBName)

        ' populate the tblServers table when it holds no data for the domain
        If Not HasData(strSQLComputers, strDB) Then
            GetSelectedComputersInDomain(strDomainName, strDatabaseName, strSQL, DC, Server, Computer)
        End If

ExitThis:
        Exit Function

' Logs and returns False; if the error came after the delete, the domain's rows may already be
' gone.
ErrorHandler:
        WriteToLog(Err.Number, Err.Description, "mfunctions", "GetComputersInDomain")
        GetSelectedComputerinDomains = False
        Resume ExitThis
    End Function

End Module
