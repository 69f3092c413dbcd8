''' <summary>
''' WMI system information collectors against the WMI stand-in (stubs/wmi/hosts.xml), which
''' describes this machine as a Windows Server 2016 Hyper-V host. The hosts come from the host
''' list table (scan option 1), as the report engine passes them.
''' </summary>
<Collection("IxtaVik")>
Public Class SystemInformationTests

    <Fact>
    Public Sub OperatingSystemOfThisMachineIsStored()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("OSInfo.ark",
                "CREATE TABLE tblDomainSummaryHostsList ([Host Name] TEXT(255), [DomainName] TEXT(255))",
                "INSERT INTO tblDomainSummaryHostsList VALUES ('localhost', 'arkwe.test')",
                "CREATE TABLE tblOperatingSystemConfiguration ([DomainName] TEXT(255), [Host Name] TEXT(255), [Operating System] TEXT(255), [Version] TEXT(255), " &
                "[Build Number] TEXT(255), [Build Type] TEXT(255), [Service Pack] TEXT(255), [Product ID] TEXT(255), [Installed Date] TEXT(255), " &
                "[Total Virtual Memory (MB)] TEXT(255), [Page File Location(s)] TEXT(255), [Time Zone] TEXT(255))")
            Dim os As New OSInfo With {.AppPath = data.Root, .DomainName = "arkwe.test"}
            os.CollectData("Report1", "", "Operating System Configuration", db, 1, True, 0)
            Assert.Equal("Microsoft Windows Server 2016 Datacenter", DataFolder.Scalar(db, "SELECT [Operating System] FROM tblOperatingSystemConfiguration WHERE [Host Name] = 'localhost'"))
        End Using
    End Sub
End Class
