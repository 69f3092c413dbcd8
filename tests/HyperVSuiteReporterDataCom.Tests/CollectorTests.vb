Imports Hyper_V_Suite_Common

Public Class CollectorTests

    Private Shared ReadOnly ThisHost As String = Environment.MachineName

    Private Shared Sub ForHost()
        mVariables.IS_RESOURCE_DOMAIN = False : mVariables.IS_RESOURCE_HOST = True : mVariables.IS_RESOURCE_VM = False
    End Sub

    <Fact>
    Public Sub MemoryOfAHostIsWrittenForEachVM()
        Using db As New ReportDatabase("Create table [tblMemoryStatus] (DomainName Text(255), [Host Name] Text(255), [VM Name] Text(255), [State] Text(255), [Startup Memory (MB)] Text(255), [Dynamic Memory Enabled] Text(255), [Minimum Memory (MB)] Text(255), [Maximum Memory (MB)] Text(255), [Assigned Memory (MB)] Text(255), [Memory Buffer (%)] Text(255), [Memory Weight] Text(255), [Memory Demand (MB)] Text(255), [Status] Text(255), [Status Recorded as on] Date)")
            ForHost()
            Dim c As New VMMemoryStatusInfo()
            c.AppPath = db.Folder & "\"
            c.HostName = ThisHost
            c.DomainName = "WORKGROUP"
            c.CollectData("Memory", "Memory", "Summary", db.File, 0, True, 1)
            Dim rows = db.Rows("select * from tblMemoryStatus order by [VM Name]")
            Console.WriteLine(db.Log)
            Assert.Equal({"SQL01", "WEB01"}, rows.Select(Function(r) r("VM Name")).ToArray())
            Assert.Equal("D", db.Rows("select * from tblStatus")(0)("ReportStatus"))
        End Using
    End Sub
End Class
