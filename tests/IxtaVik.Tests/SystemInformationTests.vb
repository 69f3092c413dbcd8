''' <summary>
''' WMI system information collectors against the WMI stand-in (stubs/wmi/hosts.xml: this machine
''' is a Windows Server 2016 Hyper-V host), set up as the report engine's wrappers set them up.
''' The hosts come from the domain summary host list (scan option 1).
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
            Dim os As New OSInfo With {.AppPath = data.Root, .DomainName = "ARKWE", .ErrorLogFileName = data.Root & "SELLETOErrorLog.Log"}
            ActivateDialogWhenShown()
            os.CollectData("OSInfo", "OSInfos", "Operating System Configuration", db, 1, True, 0)
            Dim rows = DataFolder.Rows(db, "Select [Host Name], [Operating System] from tblOperatingSystemConfiguration")
            Assert.Equal({"localhost|Microsoft Windows Server 2016 Datacenter"}, rows)
        End Using
    End Sub
End Class
