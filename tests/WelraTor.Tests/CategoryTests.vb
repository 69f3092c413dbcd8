''' <summary>
''' Standard reports per category, run as the report window runs them: the category's wrapper (the
''' resource name less its last letter) collects through the 019 collector into the category's
''' database, and the rows are read back through the wrapper's Query. WMI answers from the
''' stand-in (stubs/wmi/hosts.xml), whose "." host is this machine.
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

    ''' <summary>The category's wrapper on its database, with the host listed for the domain.</summary>
    Private Function Wrapper(ByVal resource As String, ByVal tab As String, ByVal host As String) As Object
        mHandler.GStr_Resource = resource
        mHandler.GStr_Tab = resource & "-" & tab
        Assert.True(mHandler.CheckDb(resource))
        TestFolder.Execute(mHandler.DbName(resource), "Insert into tblDomainSummaryHostsList (DomainName, [Host Name]) Values ('ARKWE', '" & host & "')")
        Dim report As Object = Activator.CreateInstance(GetType(DataHandler).Assembly.GetType("WelraTor." & Left(resource, Len(resource) - 1)))
        report.GObj_DataHandler = mHandler
        Return report
    End Function

    ''' <summary>System information of the hosts in the domain summary list (scan option 1).</summary>
    <Theory>
    <InlineData("OSInfos", "Operating System Configuration", "Microsoft Windows Server 2016 Datacenter")>
    <InlineData("HardwareInfos", "Summary", "2")>
    <InlineData("NetworkConfigurations", "IP Configuration", "[00000001] Intel(R) Ethernet Connection I217-LM")>
    <InlineData("PrinterInfos", "Printers", "HP LaserJet M507")>
    <InlineData("DisplayConfigurations", "Video Adapter Info", "Matrox G200eR2")>
    Public Sub SystemInformationOfTheListedHostIsCollected(ByVal resource As String, ByVal tab As String, ByVal expected As String)
        Dim report As Object = Wrapper(resource, tab, "localhost")
        Dim status As String = ""

        Assert.True(report.Collect(status, False, 0, 1))

        Assert.True("Done" = status, mFolder.Log)
        Assert.Equal(expected, CStr(TestFolder.Scalar(mHandler.DbName("."), Replace(report.Query, "[Host Name], ", ""))))
    End Sub

    <Fact>
    Public Sub DomainSummaryOfTheListedHostIsCollected()
        Dim report As Object = Wrapper("Domains", "Summary", Environment.MachineName)
        Dim status As String = ""

        Assert.True(report.Collect("", "", status, False, 1))

        Assert.True("Done" = status, mFolder.Log)
        Assert.Equal(1, CInt(TestFolder.Scalar(mHandler.DbName("."), "Select Count(*) from (" & report.Query & ") where [Attribute] = 'Server Type: Member Server'")))
    End Sub

    <Fact>
    Public Sub ServicesOfTheHostAreCollected()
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

    ''' <summary>
    ''' Folder permissions of the built-in collector (Report211), collected by the engine's file
    ''' routine (private, reached by reflection): the queued folder is walked before it is marked
    ''' done (Mono reads no NTFS ACLs, so each folder's read is logged).
    ''' </summary>
    <Fact>
    Public Sub BuiltinFolderPermissionsWalkTheFolder()
        mHandler.GStr_Resource = "Reports"
        mHandler.GStr_Tab = "Reports-Report211"
        mHandler.GGrid = New System.Windows.Forms.DataGridView()
        Assert.True(mHandler.CheckDb("Reports"))
        Dim args() As Object = {"Report211", 0, False, Reports.ObjectTypeEnum.ObjectTypeFolders, New Object() {mFolder.Root, Nothing}, Nothing}

        GetType(Reports).GetMethod("CollectSharedFilePermissions", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(New Reports With {.GObj_DataHandler = mHandler}, args)

        Assert.True(mFolder.Log.Contains("GetFolderObjectPermissions"), mFolder.Log)
    End Sub
End Class
