Imports Hyper_V_Suite_Common
Public Class Smoke2
    <Theory>
    <InlineData("Summary", "Summary", "")>
    <InlineData("Summary", "Management", "")>
    <InlineData("CurrentStatus", "Summary", "")>
    <InlineData("Memory", "Summary", "")>
    <InlineData("Networking", "Summary", "")>
    <InlineData("Networking", "Advanced Features", "")>
    <InlineData("Processor", "Summary", "")>
    <InlineData("Processor", "NUMA Topology", "")>
    <InlineData("Processor", "Configuration", "")>
    <InlineData("HardDisk", "Summary", "")>
    <InlineData("HardDisk", "Permissions", "")>
    <InlineData("IntegrationServices", "Summary", "")>
    <InlineData("DVDDrive", "Summary", "")>
    <InlineData("Replication", "Summary", "")>
    <InlineData("Snapshots", "Summary", "")>
    <InlineData("Snapshots", "Memory", "")>
    <InlineData("Snapshots", "Network", "")>
    <InlineData("Snapshots", "Replication", "")>
    <InlineData("Snapshots", "Processor", "")>
    <InlineData("Snapshots", "Integration Services", "")>
    <InlineData("Snapshots", "Management Actions", "")>
    <InlineData("Snapshots", "Permissions", "")>
    <InlineData("Snapshots", "Show All", "")>
    <InlineData("VMSettings", "VMSettings", "")>
    Public Sub Collect(res As String, tab As String, table As String)
        Using f As New ReportFolder()
            Dim h = f.Handler
            h.GStr_Resource = res : h.GStr_Tab = tab : h.GStr_Host = Environment.MachineName
            mVariables.IS_RESOURCE_DOMAIN = False : mVariables.IS_RESOURCE_HOST = True : mVariables.IS_RESOURCE_VM = False
            Console.WriteLine("== " & res & " " & tab & " CheckDb " & h.CheckDb("."))
            Dim m As Object = Nothing
            Select Case res
                Case "Summary" : m = New VMSummaryInfo()
                Case "CurrentStatus" : m = New VMCurrentStatusInfo()
                Case "Memory" : m = New VMMemoryStatusInfo()
                Case "Networking" : m = New VMNetworkingStatusInfo()
                Case "Processor" : m = New VMProcessorInfo()
                Case "HardDisk" : m = New VMHardDiskInfo()
                Case "IntegrationServices" : m = New VMIntegerationServicesInfo()
                Case "DVDDrive" : m = New VMDVDDriveInfo()
                Case "Replication" : m = New VMReplicationStatusInfo()
                Case "Snapshots" : m = New VMSnapshotsInfo()
                Case "VMSettings" : m = New VMSettingsInfo()
            End Select
            m.GObj_DataHandler = h
            Dim st As String = "", gen As String = ""
            Dim r = m.Collect(st, True, 0, , , gen)
            Console.WriteLine("ret=" & r & " status=" & st & " gen=" & gen)
                        Dim q As String = m.Query
            Console.WriteLine(q)
            Try
                For Each row In f.Rows(h.DbName(res), q)
                    Console.WriteLine(String.Join(" | ", row.Select(Function(kv) kv.Key & "=" & kv.Value)))
                Next
            Catch ex As Exception
                Console.WriteLine("QUERY FAIL " & ex.Message)
            End Try
            Console.WriteLine(String.Join(vbLf, f.Log.Split(ChrW(10)).Where(Function(l) l.Contains(vbTab) AndAlso Not l.Contains("HyperVInfo.src"))))
        End Using
    End Sub
End Class
