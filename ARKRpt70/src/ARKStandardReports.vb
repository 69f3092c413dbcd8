Imports System.Management

''' <summary>
''' The domain and server reports 1 to 7 (ProgId ARKRpt70.ARKStandardReports; the same class under
''' NTFSSecurityAuditorRPT.ARKStandardReports and HyperVSuiteAuditorRPT.ARKStandardReports below).
''' Domain members read the domain over LDAP and its computers over WMI; the GetAD* members read the
''' servers given. Rows go to DBFileName: domain rows under the domain's name, server rows under
''' DomainName " " and the host without "\\". An unreachable source gives one row whose key column
''' starts with "Error".
''' </summary>
<System.Runtime.InteropServices.ProgId("ARKRpt70.ARKStandardReports")>
Public Class ARKStandardReports
    Inherits StandardCollector

    ''' <summary>The first domain controller of the domain a name belongs to ("arkwe.test", "\\arkwe.test\x"), bare ("DC01"); empty when none is found.</summary>
    Public Sub GetDCName(ByVal name As String, ByVal computerDomain As String, ByRef dc As String)
        dc = ""
        For Each domain As String In {Split(Trim(name).TrimStart("\"c), "\")(0), computerDomain}
            If dc <> "" OrElse String.IsNullOrEmpty(domain) Then Continue For
            Try
                dc = CStr(Value(DomainControllers(domain).First(), "name"))
            Catch ex As Exception
                Log(ex, domain, "GetDCName")
            End Try
        Next
    End Sub

    ''' <summary>Report1: the domain's trusts (trustedDomain objects), Trusted/Trusting by trustDirection.</summary>
    Public Sub GetTrustDetails(ByVal domains As Object)
        For Each domain As String In Sources(domains)
            Try
                For Each trust In Search(domain, "(objectClass=trustedDomain)", "trustPartner", "trustDirection")
                    Dim direction As Integer = CInt(If(Value(trust, "trustDirection"), 0))
                    Insert("tblTrust", "DomainName, [DomainNames], Trusted, Trusting", domain, Value(trust, "trustPartner"), YesNo((direction And 2) <> 0), YesNo((direction And 1) <> 0))
                Next
            Catch ex As Exception
                Log(ex, domain, "GetTrustDetails")
                Insert("tblTrust", "DomainName, [DomainNames]", domain, "Error: " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>Report4: one row per domain controller, its role from the DC itself (Win32_ComputerSystem.DomainRole).</summary>
    Public Sub GetDomainInfo(ByVal domains As Object)
        ForEachComputer(domains, "GetDomainInfo", True, Sub(domain, host, os)
                                                              Dim role As Object = Nothing
                                                              Try
                                                                  role = ServerType(host)
                                                              Catch ex As Exception
                                                                  Log(ex, host, "GetDomainInfo")
                                                              End Try
                                                              Master(domain, host, role, OSType(os))
                                                          End Sub)
    End Sub

    ''' <summary>Report3: every computer of the domain with its OS type.</summary>
    Public Sub GetOSType(ByVal domains As Object)
        ForEachComputer(domains, "GetOSType", False, Sub(domain, host, os) Master(domain, host, Nothing, OSType(os)))
    End Sub

    Public Sub GetADOSType(ByVal hosts As Object, ByVal prefixes As Object, ByVal isDomain As Boolean)
        ForEachServer(hosts, "GetADOSType", Sub(host) Master(" ", host, Nothing, HostOSType(host)))
    End Sub

    ''' <summary>Report2: every computer with its OS, role, service pack and build.</summary>
    Public Sub GetHostsInfo(ByVal domains As Object)
        ForEachComputer(domains, "GetHostsInfo", False, Sub(domain, host, os) HostInfo(domain, host, OSType(os)))
    End Sub

    Public Sub GetADHostInfo(ByVal hosts As Object, ByVal prefixes As Object, ByVal isDomain As Boolean)
        ForEachServer(hosts, "GetADHostInfo", Sub(host) HostInfo(" ", host, Nothing))
    End Sub

    ''' <summary>Report5: SQL Server, IIS and Exchange services of each computer.</summary>
    Public Sub GetApplicationServers(ByVal domains As Object)
        ForEachComputer(domains, "GetApplicationServers", False, Sub(domain, host, os) AppServers(domain, host))
    End Sub

    Public Sub GetADApplicationServers(ByVal hosts As Object, ByVal prefixes As Object, ByVal isDomain As Boolean)
        ForEachServer(hosts, "GetADApplicationServers", Sub(host) AppServers(" ", host))
    End Sub

    ''' <summary>Report6: TCP/IP, Telnet and FTP services of each computer.</summary>
    Public Sub GetServiceInfo(ByVal domains As Object)
        ForEachComputer(domains, "GetServiceInfo", False, Sub(domain, host, os) Services(domain, host))
    End Sub

    Public Sub GetADServiceInfo(ByVal hosts As Object, ByVal prefixes As Object, ByVal isDomain As Boolean)
        ForEachServer(hosts, "GetADServiceInfo", Sub(host) Services(" ", host))
    End Sub

    ''' <summary>Report7: whether the computer's policy audits anything (RSOP_AuditPolicy).</summary>
    Public Sub GetAuditStatus(ByVal domains As Object)
        ForEachComputer(domains, "GetAuditStatus", False, Sub(domain, host, os) Audit(domain, host))
    End Sub

    Public Sub GetADAuditStatus(ByVal hosts As Object, ByVal prefixes As Object, ByVal isDomain As Boolean)
        ForEachServer(hosts, "GetADAuditStatus", Sub(host) Audit(" ", host))
    End Sub

    ''' <summary>Runs work on each computer (or domain controller) of each domain; a domain that cannot be read gives its error row.</summary>
    Private Sub ForEachComputer(ByVal domains As Object, ByVal member As String, ByVal controllersOnly As Boolean, ByVal work As Action(Of String, String, Object))
        For Each domain As String In Sources(domains)
            Dim found As List(Of DirectoryServices.SearchResult)
            Try
                found = If(controllersOnly, DomainControllers(domain), Computers(domain))
            Catch ex As Exception
                Log(ex, domain, member)
                Insert("tblDomainMaster", "DomainName, [ServerName], OSType", domain, "Error: " & ex.Message, "Error: " & ex.Message)
                Continue For
            End Try
            For Each computer In found
                Dim host As String = CStr(Value(computer, "name"))
                Try
                    work(domain, host, Value(computer, "operatingSystem"))
                Catch ex As Exception
                    Log(ex, host, member)
                    Master(domain, host, Nothing, "Error: " & ex.Message)
                End Try
            Next
        Next
    End Sub

    Private Sub ForEachServer(ByVal hosts As Object, ByVal member As String, ByVal work As Action(Of String))
        For Each host As String In Sources(hosts)
            Try
                work(host)
            Catch ex As Exception
                Log(ex, host, member)
                Master(" ", host, Nothing, "Error: " & ex.Message)
            End Try
        Next
    End Sub

    Private Sub Master(ByVal domain As String, ByVal host As String, ByVal serverType As Object, ByVal os As String)
        Insert("tblDomainMaster", "DomainName, [ServerName], ServerType, OSType", domain, host, serverType, os)
    End Sub

    ''' <summary>Win32_ComputerSystem.DomainRole as a server type.</summary>
    Private Shared Function ServerType(ByVal host As String) As String
        Dim role As Integer = CInt(Wmi(host, "Select DomainRole From Win32_ComputerSystem").First()("DomainRole"))
        Return {"Standalone Workstation", "Member Workstation", "Standalone Server", "Member Server", "Backup Domain Controller", "Primary Domain Controller"}(role)
    End Function

    Private Shared Function HostOSType(ByVal host As String) As String
        Return OSType(Wmi(host, "Select Caption From Win32_OperatingSystem").First()("Caption"))
    End Function

    Private Sub HostInfo(ByVal domain As String, ByVal host As String, ByVal os As String)
        Dim system As ManagementObject = Wmi(host, "Select Caption, ServicePackMajorVersion, BuildNumber From Win32_OperatingSystem").First()
        Master(domain, host, ServerType(host), If(os, OSType(system("Caption"))))
        Insert("tblOSDetails", "DomainName, [ServerName], SPack, BNumber", domain, host, CStr(system("ServicePackMajorVersion")), CStr(system("BuildNumber")))
    End Sub

    Private Function ServiceNames(ByVal host As String) As List(Of String)
        Return Wmi(host, "Select Name, State From Win32_Service Where State = 'Running'").Select(Function(s) UCase(CStr(s("Name")))).ToList()
    End Function

    Private Sub AppServers(ByVal domain As String, ByVal host As String)
        Dim names As List(Of String) = ServiceNames(host)
        Master(domain, host, Nothing, HostOSType(host))
        Insert("tblAppServers", "DomainName, [ServerName], SQLServer, IIS, EXCH", domain, host,
               YesNo(names.Any(Function(n) n = "MSSQLSERVER" OrElse n.StartsWith("MSSQL$"))), YesNo(names.Contains("W3SVC")), YesNo(names.Contains("MSEXCHANGEIS")))
    End Sub

    Private Sub Services(ByVal domain As String, ByVal host As String)
        Dim names As List(Of String) = ServiceNames(host)
        Dim tcp As Boolean = Wmi(host, "Select Name From Win32_NetworkProtocol Where Name Like '%TCP/IP%'").Any()
        Master(domain, host, Nothing, HostOSType(host))
        Insert("tblService", "DomainName, [ServerName], TCPService, TelnetService, FTPService", domain, host,
               YesNo(tcp), YesNo(names.Contains("TLNTSVR")), YesNo(names.Contains("FTPSVC") OrElse names.Contains("MSFTPSVC")))
    End Sub

    Private Sub Audit(ByVal domain As String, ByVal host As String)
        Dim audited As Boolean = Wmi(host, "Select Success, Failure From RSOP_AuditPolicy", "root\RSOP\Computer").Any(Function(p) CBool(p("Success")) OrElse CBool(p("Failure")))
        Master(domain, host, Nothing, HostOSType(host))
        Insert("tblAudit", "DomainName, [ServerName], AuditStatus", domain, host, If(audited, "Enabled", "Disabled"))
    End Sub
End Class

''' <summary>The same component under the ProgId the folder-permission parts create.</summary>
<System.Runtime.InteropServices.ProgId("NTFSSecurityAuditorRPT.ARKStandardReports")>
Public Class NTFSStandardReports
    Inherits ARKStandardReports
End Class

''' <summary>The same component under the ProgId the Hyper-V UI's start checks for.</summary>
<System.Runtime.InteropServices.ProgId("HyperVSuiteAuditorRPT.ARKStandardReports")>
Public Class HyperVStandardReports
    Inherits ARKStandardReports
End Class
