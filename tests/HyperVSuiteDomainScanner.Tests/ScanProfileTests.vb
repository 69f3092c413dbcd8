''' <summary>
''' Scan profiles as the Hyper-V UI uses them (009 mGlob CreateScanProfileFromFavorites and
''' GetComputerListForScanProfile): Initialize on the data folder, then save or read a profile.
''' </summary>
Public Class ScanProfileTests
    Implements IDisposable

    Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "ScanProfileTests-" & Guid.NewGuid().ToString("N")) & "\"
    Private ReadOnly mLog As String = mFolder & "ARKWEHyperVErrorLog.Log"

    Public Sub New()
        Directory.CreateDirectory(mFolder)
    End Sub

    Private Function Opened() As ScanProfile
        Dim profile As New ScanProfile()
        Assert.True(profile.Initialize(mFolder, mLog, "2.0"))
        Return profile
    End Function

    <Fact>
    Public Sub FavoritesBecomeAProfileThatIsReadBack()
        Assert.True(Opened().CreateProfileFromComputerList("Favorites", ScanProfile.ScanProfileTypeEnum.HyperV, ScanProfile.ScanProfileCreationDispositionEnum.CreateAlways, New String() {"HV01", "HV02"}))
        Assert.True(File.Exists(mFolder & "SavedProfiles.dat"))

        Dim hosts As Object = Nothing, count As Object = Nothing
        Dim profile As ScanProfile = Opened()
        Assert.True(profile.GetProfileComputerList("Favorites", "arkwe.test", hosts, count))
        Assert.Equal({"HV01", "HV02"}, CType(hosts, List(Of String)).ToArray())
        Assert.Equal(2, count)
        Dim type As ScanProfile.ScanProfileTypeEnum
        Assert.True(profile.GetProfileType("Favorites", type))
        Assert.Equal(ScanProfile.ScanProfileTypeEnum.HyperV, type)
        Dim names As Object = Nothing
        Assert.True(profile.GetSavedProfiles(names))
        Assert.Equal({"Favorites"}, CType(names, List(Of String)).ToArray())
    End Sub

    ''' <summary>CreateAlways replaces a profile; CreateNew keeps it and answers False.</summary>
    <Fact>
    Public Sub AnExistingProfileIsReplacedOnlyWhenAsked()
        Dim profile As ScanProfile = Opened()
        Assert.True(profile.CreateProfileFromComputerList("Lab", ScanProfile.ScanProfileTypeEnum.HyperV, ScanProfile.ScanProfileCreationDispositionEnum.CreateNew, New String() {"HV01"}))
        Assert.False(profile.CreateProfileFromComputerList("Lab", ScanProfile.ScanProfileTypeEnum.HyperV, ScanProfile.ScanProfileCreationDispositionEnum.CreateNew, New String() {"HV02"}))
        Assert.True(profile.CreateProfileFromComputerList("Lab", ScanProfile.ScanProfileTypeEnum.HyperV, ScanProfile.ScanProfileCreationDispositionEnum.CreateAlways, New String() {"HV02", "WS01"}))
        Dim hosts As Object = Nothing, count As Object = Nothing
        Assert.True(profile.GetProfileComputerList("Lab", Nothing, hosts, count))
        Assert.Equal({"HV02", "WS01"}, CType(hosts, List(Of String)).ToArray())
        Dim type As ScanProfile.ScanProfileTypeEnum
        Assert.False(profile.GetProfileType("Unknown", type))
    End Sub

    ''' <summary>A data folder that is not there gives no store; the failure is in the log given.</summary>
    <Fact>
    Public Sub AMissingDataFolderFailsAndIsLogged()
        Dim profile As New ScanProfile()
        Assert.False(profile.Initialize(mFolder & "missing\", mLog, "2.0"))
        Dim hosts As Object = Nothing, count As Object = Nothing
        Assert.False(profile.GetProfileComputerList("Favorites", "", hosts, count))
        Assert.Contains("ARKWEHyperV-DomainScanner-ScanProfile-Initialize", File.ReadAllText(mLog))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mFolder, True)
    End Sub
End Class
