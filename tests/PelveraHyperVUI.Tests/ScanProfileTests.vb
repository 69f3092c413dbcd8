Imports Hyper_V_Suite_DomainScanner

''' <summary>
''' The domains of a scan profile, which the UI's reports list when a profile is applied: each
''' domain once, and none for hosts saved as a plain computer list.
''' </summary>
<Collection("PelveraHyperVUI")>
Public Class ScanProfileTests

    <Fact>
    Public Sub ProfileListsEachDomainOnce()
        Using data As New DataFolder()
            Dim profile As New ScanProfile
            Assert.True(profile.Initialize(data.UserData, Path.Combine(data.UserData, "scan.log"), "2.0"))
            Assert.True(profile.CreateProfileFromComputerList("Lab", ScanProfile.ScanProfileTypeEnum.HyperV, ScanProfile.ScanProfileCreationDispositionEnum.CreateNew, New List(Of String) From {"HVHOST01"}))
            data.Execute(Path.Combine(data.UserData, ScanComputerProfile_DB),
                "INSERT INTO [tblSavedProfileDetails] ([Profile Name], [DomainName], [Host Name]) VALUES ('Lab', 'LAB', 'HVHOST02')",
                "INSERT INTO [tblSavedProfileDetails] ([Profile Name], [DomainName], [Host Name]) VALUES ('Lab', 'LAB', 'HVHOST03')")
            Dim domains As Object = Nothing, count As Object = Nothing
            Assert.True(profile.GetProfileDomainList("Lab", domains, count))
            Assert.Equal({"LAB"}, CType(domains, String()))
            Assert.Equal(1, CInt(count))
        End Using
    End Sub

End Class
