Namespace CustomControls

    Public Delegate Sub AppDataFolderChangeHandler(ByVal oldAppData As String, ByVal newAppData As String)
    Public Delegate Sub LicenseActivatedHandler(ByVal evalType As mGlob.EvalTypeEnum, ByVal isEvalExpired As Boolean)
    Public Delegate Sub ProductUpgradeHandler(ByVal showConfigSettings As Boolean)

    ''' <summary>
    ''' The licence screen of mGlob.ShowAboutDialog, shown by the licence engine: LoadLicense readies
    ''' the engine with the product details set here, ShowLicenseInfo opens the screen and passes its
    ''' data folder change, activation and upgrade on to the given handlers.
    ''' </summary>
    Public Class LicenseInfoForm
        Private mEngine As VssLic.VSSEvalClass

        ''' <summary>The folder the engine keeps its configuration in.</summary>
        Public Property OrgName As String
        Public Property ProductName As String
        Public Property ProductShortName As String
        Public Property ProductVersion As String
        Public Property CopyRight As String

        ''' <summary>
        ''' productKey names the product for licence sharing (enableSharing asks for it).
        ''' </summary>
        Public Sub LoadLicense(ByVal productKey As String, ByVal enableSharing As Boolean)
            mEngine = New VssLic.VSSEvalClass()
            mEngine.setConfigPath(OrgName)
            mEngine.SetProductName(ProductName)
            mEngine.SetShortProductName(ProductShortName)
            mEngine.SetProductVersion(ProductVersion)
            mEngine.SetProductCopyright(CopyRight)
            mEngine.EnableLicenseSharing(productKey, enableSharing)
            mEngine.GetModules().Add("Windows", ProductVersion)
        End Sub

        Public Sub ShowLicenseInfo(ByVal parent As IWin32Window, ByVal loadAtStartup As Boolean, ByVal productLogo As Image, _
                                   ByVal installPath As String, ByVal commonAppDataPath As String, ByVal userDataPath As String, _
                                   ByVal appDataFolderName As String, ByVal showConfigSettings As Boolean, _
                                   ByVal onAppDataFolderChange As AppDataFolderChangeHandler, _
                                   ByVal onLicenseActivated As LicenseActivatedHandler, _
                                   ByVal onProductUpgrade As ProductUpgradeHandler)
            If mEngine Is Nothing Then LoadLicense(ProductName, False)
            Dim engine As VssLic.VSSEvalClass = mEngine
            engine.ExecuteUIFiles(parent, loadAtStartup, productLogo, installPath, commonAppDataPath, userDataPath, appDataFolderName, showConfigSettings, _
                                  Sub(oldDir, newDir) onAppDataFolderChange(oldDir, newDir), _
                                  Sub(licenseType, showPopup) onLicenseActivated(CType(CInt(licenseType), mGlob.EvalTypeEnum), engine.isExpired()), _
                                  Sub(upgradeNow) onProductUpgrade(upgradeNow))
        End Sub
    End Class

End Namespace
