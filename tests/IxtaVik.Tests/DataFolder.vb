''' <summary>
''' Points the product's data folder (the configuration file's CommonAppDataPath, where the error
''' log is kept) at a fresh temporary folder for one test and puts the old configuration back.
''' </summary>
Public Class DataFolder
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "IxtaVikTests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly UserData As String = Path.Combine(Root, "ARKWE 9.x")
    Private ReadOnly mSaved As String

    Public Sub New()
        Directory.CreateDirectory(mGlob.CommonAppDataPath)
        mSaved = If(File.Exists(mGlob.ConfigurationFilePath), File.ReadAllText(mGlob.ConfigurationFilePath), Nothing)
        Directory.CreateDirectory(UserData)
        File.WriteAllText(mGlob.ConfigurationFilePath, "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & Root & "</CommonAppDataPath></Configuration>")
        mGlob.RefreshConfigurationData()
    End Sub

    ''' <summary>The lines of the error log written under this data folder.</summary>
    Public ReadOnly Property LogLines As String()
        Get
            Dim file As String = Path.Combine(UserData, "ARKWEErrorLog.Log")
            Return If(IO.File.Exists(file), IO.File.ReadAllLines(file), New String() {})
        End Get
    End Property

    ''' <summary>Creates a folder (and its parents) under Root and returns its path.</summary>
    Public Function MakeFolder(ByVal relative As String) As String
        Dim folder As String = Path.Combine(Root, "share", relative)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mSaved IsNot Nothing Then File.WriteAllText(mGlob.ConfigurationFilePath, mSaved) Else File.Delete(mGlob.ConfigurationFilePath)
        mGlob.RefreshConfigurationData()
        Directory.Delete(Root, True)
    End Sub
End Class
