<Collection("ARKWECommon")>
Public Class LicenceTests

    <Fact>
    Public Sub CheckEval_RefusesAndSetsTheEvaluationGlobals()
        Using data As New DataFolder()
            mGlob.GB_FullVersion = True
            Assert.False(mGlob.CheckEval(False))
            Assert.Equal(mGlob.VSSEvalType.VSSEvalTypeExpired, mGlob.gVssEvalType)
            Assert.True(mGlob.gblnEvalExpired)
            Assert.False(mGlob.GB_FullVersion)
            Assert.Equal("Unlicensed", mGlob.gstrLicenseDisplayName)
        End Using
    End Sub

    <Fact>
    Public Sub ShowAboutDialog_ShowsTheUnlicensedScreen_AndAChangedDataFolderGetsTheSettings()
        Using data As New DataFolder()
            Directory.CreateDirectory(Path.Combine(data.UserData, "Settings"))
            File.WriteAllText(Path.Combine(data.UserData, "Settings", "ConnectionDetails.xml"), "<Connections/>")
            Dim newRoot As String = Path.Combine(data.Root, "new")
            Dim state As String = Nothing
            Ui.WhenShown("LicenseScreen", Sub(f)
                                              Dim screen As VssLic.LicenseScreen = CType(f, VssLic.LicenseScreen)
                                              state = screen.State.Text
                                              Assert.Equal(data.UserData, screen.DataFolder.Text)
                                              screen.DataFolder.Text = newRoot
                                              Ui.WhenShown("SettingsCopierConfirmationDialog", Sub(d) Ui.Click(d, "Copy"))
                                              screen.ChangeFolder.PerformClick()
                                              screen.Close()
                                          End Sub)
            mGlob.ShowAboutDialog(Nothing, New Bitmap(16, 16))

            Assert.Contains("not licensed", state)
            Assert.Equal(Path.Combine(newRoot, "ARKWE 9.x"), mGlob.CommonUserDataPath)
            Assert.Contains("<CommonAppDataPath>" & newRoot & "</CommonAppDataPath>", File.ReadAllText(mGlob.ConfigurationFilePath))
            Assert.True(File.Exists(Path.Combine(newRoot, "ARKWE 9.x", "Settings", "ConnectionDetails.xml")))
            Assert.True(File.Exists(Path.Combine(data.UserData, "Settings", "ConnectionDetails.xml")))
            Assert.False(mGlob.GB_FullVersion)
        End Using
    End Sub
End Class
