''' <summary>
''' Standard reports per category, as the report window and the scheduled runner run them: the
''' category's wrapper (the resource name less its last letter) collects through the 019
''' collector into the category's database, and the rows are read back through the wrapper's
''' Query. WMI answers from the stand-in (stubs/wmi/hosts.xml), whose "." host is this machine.
''' </summary>
Public Class CategoryTests
    Implements IDisposable

    Private ReadOnly mFolder As New TestFolder
    Private ReadOnly mHandler As New DataHandler

    Public Sub New()
        mHandler.GStr_Path = mFolder.Root
        mHandler.GStr_Domain = "ARKWE"
        mHandler.GStr_Host = ""
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mFolder.Dispose()
    End Sub

    ''' <summary>Creates the category's database and lists the host for the domain (scan option 1).</summary>
    Private Function Prepare(ByVal resource As String, ByVal tab As String, ByVal host As String) As String
        mHandler.GStr_Resource = resource
        mHandler.GStr_Tab = resource & "-" & tab
        Assert.True(mHandler.CheckDb(resource))
        Dim db As String = mHandler.DbName(resource)
        TestFolder.Execute(db, "Insert into tblDomainSummaryHostsList (DomainName, [Host Name]) Values ('ARKWE', '" & host & "')")
        Return db
    End Function

    <Fact>
    Public Sub OSInfoCollectsTheOperatingSystemOfEachListedHost()
        Dim db As String = Prepare("OSInfos", "Operating System Configuration", "localhost")
        Dim report As Object = New OSInfo
        report.GObj_DataHandler = mHandler
        Dim status As String = ""

        Assert.True(report.Collect(status, False, 0, 1))

        Assert.True("Done" = status, mFolder.Log)
        Assert.Equal("Microsoft Windows Server 2016 Datacenter", TestFolder.Scalar(db, Replace(report.Query, "[Host Name], ", "")))
    End Sub

    <Fact>
    Public Sub HardwareInfoCollectsTheSummaryOfEachListedHost()
        Dim db As String = Prepare("HardwareInfos", "Summary", "localhost")
        Dim report As Object = New HardwareInfo
        report.GObj_DataHandler = mHandler
        Dim status As String = ""

        Assert.True(report.Collect(status, False, 0, 1))

        Assert.True("Done" = status, mFolder.Log)
        Assert.Equal("localhost", TestFolder.Scalar(db, report.Query))
    End Sub

    <Fact>
    Public Sub ServiceCollectsTheServicesOfTheHost()
        mHandler.GStr_Resource = "Services"
        mHandler.GStr_Tab = "Services-General"
        mHandler.GStr_Host = Environment.MachineName
        Assert.True(mHandler.CheckDb("Services"))
        Dim report As Object = New Service
        report.GObj_DataHandler = mHandler
        Dim status As String = ""

        Assert.True(report.Collect(status, False))

        Assert.True("Done" = status, mFolder.Log)
        Assert.Equal(3, CInt(TestFolder.Scalar(mHandler.DbName("."), "Select Count(*) from (" & report.Query & ")")))
    End Sub

    <Fact>
    Public Sub DomainCollectsTheSummaryOfEachListedHost()
        Dim db As String = Prepare("Domains", "Summary", Environment.MachineName)
        Dim report As Object = New Domain
        report.GObj_DataHandler = mHandler
        Dim status As String = ""

        Assert.True(report.Collect("", "", status, False, 1))

        Assert.True("Done" = status, mFolder.Log)
        Assert.Equal("Server Type: Member Server", TestFolder.Scalar(db, report.Query & " And [Attribute] Like 'Server Type%'"))
    End Sub

    <Fact>
    Public Sub UserCollectsTheGroupsOfTheDomainController()
        ARKWECommon.ADConnectionManager.SaveInConnectionTable(Nothing, "arkwe.test", "arkwe.test", 1, False, "CN=Administrator,CN=Users,DC=arkwe,DC=test", False, "Connected", "Arkwe.Admin1")
        mHandler.GStr_Resource = "Users"
        mHandler.GStr_Tab = "Users-Group-Members"
        mHandler.GStr_Host = "DC01"
        mHandler.GstrCustomDomainName = "arkwe.test"
        Assert.True(mHandler.CheckDb("Users"))
        Dim report As Object = New User
        report.GObj_DataHandler = mHandler
        Dim status As String = ""

        Assert.True(report.Collect(status, False))

        Assert.True("Done" = status, mFolder.Log)
        Assert.Equal(12, CInt(TestFolder.Scalar(mHandler.DbName("."), "Select Count(*) from (" & report.Query & ")")))
    End Sub
End Class
