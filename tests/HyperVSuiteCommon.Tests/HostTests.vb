''' <summary>
''' Host checks against the stand-in WMI hosts (stubs/wmi/hosts.xml): this machine is a Hyper-V
''' host (root\virtualization\v2) with WEB01 and SQL01, HVHOST02 a Windows 2008 R2 (6.1) host
''' with LEGACY01, FILESRV01 a file server without Hyper-V.
''' </summary>
<Collection("HyperVSuiteCommon")>
Public Class HostTests

    <Fact>
    Public Sub LocalHostIsAHyperVHostWithItsMachines()
        Using data As New DataFolder()
            Assert.StartsWith("10.0", mGlob.GetWindowsVersion(Environment.MachineName, "", ""))
            Assert.True(mGlob.IsHostingComputerSystem(Environment.MachineName, "", ""))
            Assert.Equal({"SQL01", "WEB01"}, mGlob.GetVMList(Environment.MachineName, "", "").OrderBy(Function(n) n).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub OlderHostIsReadInTheFirstVirtualizationNamespace()
        Using data As New DataFolder()
            Assert.StartsWith("6.1", mGlob.GetWindowsVersion("HVHOST02", "LAB\Administrator", "Passw0rd!"))
            Assert.True(mGlob.IsHostingComputerSystem("HVHOST02", "LAB\Administrator", "Passw0rd!"))
            Assert.Equal({"LEGACY01"}, mGlob.GetVMList("HVHOST02", "LAB\Administrator", "Passw0rd!").ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' A server without Hyper-V is no host; refused credentials give no version, no host and no
    ''' machines, and are logged.
    ''' </summary>
    <Fact>
    Public Sub NonHostsAndRefusedCredentials()
        Using data As New DataFolder()
            Assert.False(mGlob.IsHostingComputerSystem("FILESRV01", "LAB\Administrator", "Passw0rd!"))
            Assert.Equal("", mGlob.GetWindowsVersion("HVHOST02", "LAB\Administrator", "wrong"))
            Assert.False(mGlob.IsHostingComputerSystem("HVHOST02", "LAB\Administrator", "wrong"))
            Assert.Empty(mGlob.GetVMList("HVHOST02", "LAB\Administrator", "wrong"))
            Assert.Contains("GetWindowsVersion", data.Log)
            Assert.Contains("mGlob-IsHostingComputerSystem", data.Log)
        End Using
    End Sub

    ''' <summary>
    ''' The PDC lookup goes through the Windows directory classes (the DsGetDcName locator), which
    ''' Mono does not have: it answers nothing and logs the failure.
    ''' </summary>
    <Fact>
    Public Sub PdcLookupNeedsTheWindowsLocator()
        Using data As New DataFolder()
            Assert.Null(mGlob.GetPDCName("arkwe.test", "CN=Administrator,CN=Users,DC=arkwe,DC=test", "Arkwe.Admin1"))
            Assert.Contains("ARKWEHyper-V-Common-mGlob-GetPDCName", data.Log)
        End Using
    End Sub

    ''' <summary>Account types follow the SID use codes: 8 is unknown, 9 a computer.</summary>
    <Fact>
    Public Sub AccountTypesFollowTheSidNameUseCodes()
        Dim label As String = Nothing
        mGlob.GetSidUsage(8, label)
        Assert.Equal("Unknown", label)
        mGlob.GetSidUsage(9, label)
        Assert.Equal("Computer", label)
    End Sub
End Class
