''' <summary>
''' The installed-applications report component (ProgId ARKRpt70.SystemInfo, Report305): the
''' products Windows Installer lists on each host (WMI Win32_Product) into tblInstalledApps.
''' </summary>
<System.Runtime.InteropServices.ProgId("ARKRpt70.SystemInfo")>
Public Class SystemInfo
    Inherits HostCollector

    Public Sub GetApplications(ByVal list As Object, ByVal isDomain As Boolean)
        CollectHosts(list, isDomain, "tblInstalledApps", "ApplicationName",
            Function(host) Wmi(host, "Select * from Win32_Product").Select(
                Function(p) New Dictionary(Of String, Object) From {{"ApplicationName", p("Name")}, {"Version", p("Version")},
                    {"Path", p("InstallLocation")}, {"InstalledDate", WmiDate(p("InstallDate"))}, {"Publisher", p("Vendor")}}))
    End Sub
End Class
