''' <summary>
''' The host steps of the UI's "add a host" and "remove a host" jobs, against the stand-in WMI
''' hosts (stubs/wmi/hosts.xml) and an Access host list (HyperVMain.lst).
''' </summary>
<Collection("PelveraHyperVUI")>
Public Class HostTests

    ''' <summary>An added host is saved with the operating system its WMI reports.</summary>
    <Fact>
    Public Sub AddedHostIsSavedWithItsOperatingSystem()
        Dim os As String = "unread"
        Assert.True(ARKWECommon.Utilities.GetHostMachineInfo("HVHOST02", "LAB\Administrator", "Passw0rd!", os))
        Assert.Contains("2008 R2", os)
    End Sub

    ''' <summary>Refused credentials read nothing and leave the caller's value.</summary>
    <Fact>
    Public Sub RefusedCredentialsReadNoOperatingSystem()
        Dim os As String = "unread"
        Assert.False(ARKWECommon.Utilities.GetHostMachineInfo("HVHOST02", "LAB\Administrator", "wrong", os))
        Assert.Equal("unread", os)
    End Sub

    ''' <summary>Removing a host drops its row from the host list and keeps the others.</summary>
    <Fact>
    Public Sub RemovedHostLeavesTheHostList()
        Using data As New DataFolder()
            Dim db As String = data.NewDatabase("HyperVMain.lst",
                "CREATE TABLE [tblHosts] ([Host Name] TEXT(255), [Domain Name] TEXT(255))",
                "INSERT INTO [tblHosts] VALUES ('HVHOST01', 'LAB')",
                "INSERT INTO [tblHosts] VALUES ('HVHOST02', 'LAB')")
            ADConnectionManager.DeleteHostEntryInDB("HVHOST01")
            Assert.Equal({"HVHOST02"}, data.Column(db, "Select [Host Name] from [tblHosts]").ToArray())
        End Using
    End Sub

End Class
