''' <summary>
''' Standard reports per category: the engine's wrapper classes call the 019 collectors, which
''' write into the category's report database (WMI categories on the WMI stand-in, whose "." host
''' is this machine).
''' </summary>
Public Class CategoryTests
    Implements IDisposable

    Private ReadOnly mFolder As New TestFolder
    Private ReadOnly mHandler As New DataHandler

    Public Sub New()
        mHandler.GStr_Path = mFolder.Root
        mHandler.GStr_Domain = "ARKWE"
        mHandler.GStr_Interactive = "N"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mFolder.Dispose()
    End Sub

    ''' <summary>Creates the category's database and lists this machine for the domain.</summary>
    Private Function PrepareHostList(ByVal resource As String, ByVal tab As String) As String
        mHandler.GStr_Resource = resource
        mHandler.GStr_Tab = resource & "-" & tab
        Assert.True(mHandler.CheckDb(resource))
        Dim db As String = mHandler.DbName(resource)
        TestFolder.Execute(db, "Insert into tblDomainSummaryHostsList (DomainName, [Host Name]) Values ('ARKWE', 'localhost')")
        Return db
    End Function

    <Fact>
    Public Sub OSInfoCollectsTheOperatingSystemOfEachListedHost()
        Dim db As String = PrepareHostList("OSInfos", "Operating System Configuration")
        Dim report As New OSInfo
        report.GObj_DataHandler = mHandler
        Dim status As String = ""

        Assert.True(report.Collect(status, True, 0, 1))

        Assert.True("Done" = status, mFolder.Log)
        Assert.True("Microsoft Windows Server 2016 Datacenter" = TestFolder.Scalar(db, "Select [Operating System] from tblOperatingSystemConfiguration where DomainName = 'ARKWE'"), mFolder.Log)
    End Sub
End Class
