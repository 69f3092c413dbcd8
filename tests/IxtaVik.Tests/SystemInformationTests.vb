''' <summary>
''' WMI system information collectors against the WMI stand-in (stubs/wmi/hosts.xml: this machine
''' is a Windows Server 2016 Hyper-V host), set up as the report engine's wrappers set them up for
''' an interactive run. The hosts come from the domain summary host list (scan option 1).
''' </summary>
<Collection("IxtaVik")>
Public Class SystemInformationTests

    <Fact>
    Public Sub OperatingSystemOfThisMachineIsStored()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("OSInfo.ark",
                "Create table [tblOperatingSystemConfiguration] (DomainName Text(255), [Host Name] Text(255), [Operating System] Text(100), [Version] Text(55), [Build Type] Text(100), [Service Pack] Text(55), [Total Virtual Memory (MB)] Text(35), [Installed Date] Date, [Time Zone] Text(255), [Page File Location(s)] Text(255), [Product ID] Text(255))",
                "Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))",
                "Insert into [tblDomainSummaryHostsList] Values ('ARKWE', 'localhost')")
            Dim os As New OSInfo With {.AppPath = data.Root, .DomainName = "ARKWE"}
            ActivateDialogWhenShown()
            os.CollectData("OSInfo", "OSInfos", "Operating System Configuration", db, 1, True, 0)
            Assert.Equal({"localhost|Microsoft Windows Server 2016 Datacenter|10.0.14393"},
                         DataFolder.Rows(db, "Select [Host Name], [Operating System], [Version] from tblOperatingSystemConfiguration"))
            Assert.Equal({"ARKWE|D"}, DataFolder.Rows(db, "Select Src, ReportStatus from tblStatus"))
        End Using
    End Sub

    <Fact>
    Public Sub HardwareSummaryOfThisMachineIsStored()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("HardwareInfo.ark",
                "Create table [tblHardwareSummary] (DomainName Text(255), [Host Name] Text(255), [Number of Processor(s)] Number, [System Model] Text(255), [System Manufacturer] Text(255), [System type] Text(55), [Total Physical Memory (MB)] Text(55), [Processor(s)] Text(255), [BIOS Version] Text(55), [Network Adapter(s)] Text(255), [IP Address] Text(60), [Disk(s)] Text(255), [Number of Partitions in Disk] Number, [Disk Capacity (GB)] Text(25) , [Boot Device] Text(255), [Windows Directory] Text(255), [System Directory] Text(255), [System Locale] Text(255))",
                "Create table [tblDomainSummaryHostsList] (DomainName Text(255), [Host Name] Text(255))",
                "Insert into [tblDomainSummaryHostsList] Values ('ARKWE', 'localhost')")
            Dim hardware As New HardwareInfo With {.AppPath = data.Root, .DomainName = "ARKWE"}
            ActivateDialogWhenShown()
            hardware.CollectData("Summary", "ARKWE", "Summary", db, 1, True, 0)
            Assert.Contains("localhost|Dell Inc.|PowerEdge R640|65536|DELL PERC H730P Mini SCSI Disk Device|C:\Windows",
                            DataFolder.Rows(db, "Select [Host Name], [System Manufacturer], [System Model], [Total Physical Memory (MB)], [Disk(s)], [Windows Directory] from tblHardwareSummary"))
            Assert.Empty(DataFolder.Rows(db, "Select * from tblError"))
        End Using
    End Sub
End Class
