Imports System.IO

''' <summary>
''' The resource report component (ProgIds ARKRpt70.Resources and NTFSSecurityAuditorRPT.Resources):
''' the shared printers (Report302, tblPrinter), fixed drives (Report303, tblDrive) and scheduled
''' tasks (Report304, tblScheduledTasks) of hosts, read through WMI and the Task Scheduler service,
''' and the folders and files under shares for the folder and file permission reports.
''' </summary>
<System.Runtime.InteropServices.ProgId("ARKRpt70.Resources")>
Public Class Resources
    Inherits HostCollector

    Public Property ReportID As String
    Public Property ReportStatusWndHandle As Integer
    Public Property FolderNameWndHandle As Integer
    Public Property ReportCancelStatus As Integer
    Public Property rsShareProp As Object
    Public Property rsShareSecurity As Object

    Public Sub GetPrinters(ByVal list As Object, ByVal isDomain As Boolean)
        CollectHosts(list, isDomain, "tblPrinter", "PrinterName",
            Function(host) Wmi(host, "Select * from Win32_Printer Where ShareName Is Not Null").Select(
                Function(p) New Dictionary(Of String, Object) From {{"PrinterName", p("Name")}, {"ShareName", p("ShareName")},
                    {"PortName", p("PortName")}, {"DriverName", p("DriverName")}, {"Comment", p("Comment")}}))
    End Sub

    ''' <summary>Sizes in MB.</summary>
    Public Sub GetDrives(ByVal list As Object, ByVal isDomain As Boolean)
        CollectHosts(list, isDomain, "tblDrive", "Drive",
            Function(host) Wmi(host, "Select * from Win32_LogicalDisk Where DriveType = 3").Select(
                Function(d) New Dictionary(Of String, Object) From {{"Drive", d("DeviceID")}, {"Capacity", CDbl(d("Size")) / 1048576},
                    {"UsedSpace", Format((CDbl(d("Size")) - CDbl(d("FreeSpace"))) / 1048576, "0.00")}, {"FreeSpace", Format(CDbl(d("FreeSpace")) / 1048576, "0.00")}}))
    End Sub

    ''' <summary>The tasks of the host's Task Scheduler root folder.</summary>
    Public Sub GetScheduledTasks(ByVal list As Object, ByVal isDomain As Boolean)
        CollectHosts(list, isDomain, "tblScheduledTasks", "TaskName",
            Function(host)
                Dim service As Object = CreateObject("Schedule.Service")
                service.Connect(host)
                Dim rows As New List(Of Dictionary(Of String, Object))
                For Each task As Object In service.GetFolder("\").GetTasks(1)
                    Dim d As Object = task.Definition
                    Dim action As Object = If(d.Actions.Count > 0, d.Actions(1), Nothing)
                    Dim schedule As New List(Of String)
                    For Each t As Object In d.Triggers
                        schedule.Add(Choose(t.Type + 1, "On an event", "One time", "Daily", "Weekly", "Monthly", "Monthly (day of week)", "When idle", "At task creation", "At system startup", "At log on") &
                                     If(String.IsNullOrEmpty(t.StartBoundary), "", ", starting " & t.StartBoundary))
                    Next
                    rows.Add(New Dictionary(Of String, Object) From {{"TaskName", task.Name}, {"Application", action?.Path}, {"Startin", action?.WorkingDirectory},
                        {"Comments", d.RegistrationInfo.Description}, {"RunAs", d.Principal.UserId}, {"Enabled", If(task.Enabled, "Yes", "No")},
                        {"ScheduleDescription", String.Join("; ", schedule)}, {"NextRunTime", RunTime(task.NextRunTime)}, {"LastRunTime", RunTime(task.LastRunTime)},
                        {"Status", Choose(task.State + 1, "Unknown", "Disabled", "Queued", "Ready", "Running")}, {"LastResult", "0x" & Hex(task.LastTaskResult)},
                        {"Creator", d.RegistrationInfo.Author}, {"Start If Idle", CStr(d.Settings.RunOnlyIfIdle)}, {"Stop If Ceases To Idle", CStr(d.Settings.IdleSettings.StopOnIdleEnd)},
                        {"Dont Start If On Batteries", CStr(d.Settings.DisallowStartIfOnBatteries)}, {"Stop If Going On Batteries", CStr(d.Settings.StopIfGoingOnBatteries)},
                        {"Wake Computer To Run Task", CStr(d.Settings.WakeToRun)}})
                Next
                Return rows
            End Function)
    End Sub

    ''' <summary>Task Scheduler gives 30 Dec 1899 for a time that never was or is not due.</summary>
    Private Shared Function RunTime(ByVal value As Date) As Object
        Return If(value.Year < 1900, Nothing, CObj(value))
    End Function

    Public Sub GetFolderPermissions(ByVal folders As Object, ByVal subFolders As Object, ByVal levels As Object, ByVal table As String, ByVal securityTable As String, ByVal systemObjects As Boolean)
        CollectFolders(folders, subFolders, levels, table, False, systemObjects)
    End Sub

    Public Sub GetFilePermissions(ByVal folders As Object, ByVal subFolders As Object, ByVal levels As Object, ByVal table As String, ByVal securityTable As String, ByVal systemObjects As Boolean)
        CollectFolders(folders, subFolders, levels, table, True, systemObjects)
    End Sub

    ''' <summary>
    ''' One row per folder (and, for the file reports, per file) under each share path, down to its
    ''' level (0: all subfolders when they are included, else the share's own folders), hidden and
    ''' system ones only with systemObjects. The owner comes from the security descriptor where the
    ''' platform reads one (Mono reads no NTFS ACLs: the owner stays empty); access entries are
    ''' not listed.
    ''' </summary>
    Private Sub CollectFolders(ByVal folders As Object, ByVal subFolders As Object, ByVal levels As Object, ByVal table As String, ByVal withFiles As Boolean, ByVal systemObjects As Boolean)
        If Not IsArray(folders) Then Exit Sub
        Dim cn As Object = Nothing
        If IsMDB Then
            cn = CreateObject("ADODB.Connection")
            cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DBFileName)
        End If
        Try
            For i As Integer = 0 To UBound(folders)
                Dim share As String = CStr(If(folders(i), ""))
                If Trim(share) = "" Then Continue For
                Dim host As String = If(share.StartsWith("\\"), share.Substring(2).Split("\"c)(0), Environment.MachineName)
                Dim depth As Integer = CInt(If(levels(i), 0))
                Try
                    Walk(cn, table, host, share, share, If(depth > 0, depth, If(CBool(If(subFolders(i), False)), Integer.MaxValue, 1)), withFiles, systemObjects)
                Catch ex As Exception
                    Log(ex, share, "CollectFolders")
                End Try
            Next
        Finally
            If cn IsNot Nothing Then cn.Close()
        End Try
    End Sub

    Private Sub Walk(ByVal cn As Object, ByVal table As String, ByVal host As String, ByVal share As String, ByVal folder As String, ByVal depth As Integer, ByVal withFiles As Boolean, ByVal systemObjects As Boolean)
        Dim entries As New List(Of String)(Directory.GetDirectories(folder))
        If withFiles Then entries.AddRange(Directory.GetFiles(folder))
        For Each entry As String In entries
            If Not systemObjects AndAlso (File.GetAttributes(entry) And (FileAttributes.Hidden Or FileAttributes.System)) <> 0 Then Continue For
            Dim row As New Dictionary(Of String, Object) From {{"Host Name", host}, {"Share Name", share}, {"Owner", Owner(entry)}}
            If withFiles Then
                row("Folder or File Name") = Path.GetFileName(entry)
                row("Folder or File Type") = If(Directory.Exists(entry), "Folder", "File")
                row("Folder or File Path") = entry
            Else
                row("Sub-Folders") = Path.GetFileName(entry)
                row("Folder Path") = entry
            End If
            AddRow(cn, table, row, If(IsMDB, Nothing, rsShareProp))
            If depth > 1 AndAlso Directory.Exists(entry) Then Walk(cn, table, host, share, entry, depth - 1, withFiles, systemObjects)
        Next
    End Sub

    Private Shared Function Owner(ByVal entry As String) As Object
        Try
            Dim security As System.Security.AccessControl.FileSystemSecurity = If(Directory.Exists(entry), CType(Directory.GetAccessControl(entry), System.Security.AccessControl.FileSystemSecurity), File.GetAccessControl(entry))
            Return security.GetOwner(GetType(System.Security.Principal.NTAccount)).Value
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class

Namespace Global.NTFSSecurityAuditorRPT
    ''' <summary>The same component under the name the permission reports create it by.</summary>
    Public Class Resources
        Inherits ARKRpt70.Resources
    End Class
End Namespace
