''' <summary>
''' Points the product's data folder (ARKWEConfiguration.xml in the InstallState folder) at a fresh
''' temporary folder for a test, and puts the old configuration back afterwards.
''' </summary>
Public Class DataFolder
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ARKWECommonTests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly UserData As String = Path.Combine(Root, "ARKWE 9.x")
    Private ReadOnly mSaved As String
    Private ReadOnly mCwd As String = Environment.CurrentDirectory

    Public Sub New()
        Directory.CreateDirectory(mGlob.CommonAppDataPath)
        mSaved = If(File.Exists(mGlob.ConfigurationFilePath), File.ReadAllText(mGlob.ConfigurationFilePath), Nothing)
        Directory.CreateDirectory(UserData)
        Write(Root)
        mGlob.RefreshConfigurationData()
    End Sub

    Public Sub Write(ByVal dataPath As String)
        File.WriteAllText(mGlob.ConfigurationFilePath, "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & dataPath & "</CommonAppDataPath></Configuration>")
    End Sub

    Public ReadOnly Property Log As String
        Get
            Dim file As String = Path.Combine(UserData, "ARKWEErrorLog.Log")
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), String.Empty)
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = mCwd
        If mSaved IsNot Nothing Then File.WriteAllText(mGlob.ConfigurationFilePath, mSaved) Else File.Delete(mGlob.ConfigurationFilePath)
        mGlob.RefreshConfigurationData()
        Directory.Delete(Root, True)
    End Sub
End Class
