''' <summary>
''' Points the product's data folder (the configuration's CommonAppDataPath: the profile stores,
''' ARKMain.lst and the error log) at a fresh temporary folder for one test, and puts the old
''' configuration back.
''' </summary>
Public Class DataFolder
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "NorbeVoTests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly UserData As String = Path.Combine(Root, "ARKWE 9.x")
    Private ReadOnly mSaved As String

    Public Sub New()
        Directory.CreateDirectory(ARKWECommon.mGlob.CommonAppDataPath)
        mSaved = If(File.Exists(ARKWECommon.mGlob.ConfigurationFilePath), File.ReadAllText(ARKWECommon.mGlob.ConfigurationFilePath), Nothing)
        Directory.CreateDirectory(UserData)
        File.WriteAllText(ARKWECommon.mGlob.ConfigurationFilePath, "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & Root & "</CommonAppDataPath></Configuration>")
        ARKWECommon.mGlob.RefreshConfigurationData()
    End Sub

    Public ReadOnly Property Log As String
        Get
            Dim file As String = Path.Combine(UserData, "ARKWEErrorLog.Log")
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), String.Empty)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If mSaved IsNot Nothing Then File.WriteAllText(ARKWECommon.mGlob.ConfigurationFilePath, mSaved) Else File.Delete(ARKWECommon.mGlob.ConfigurationFilePath)
        ARKWECommon.mGlob.RefreshConfigurationData()
        Directory.Delete(Root, True)
    End Sub
End Class
