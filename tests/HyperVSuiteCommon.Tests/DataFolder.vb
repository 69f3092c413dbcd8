''' <summary>
''' Points the suite's data folder (ARKWEConfiguration.xml in the common application data folder)
''' at a fresh temporary folder for a test, and puts the old configuration back afterwards.
''' </summary>
Public Class DataFolder
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "HyperVSuiteCommonTests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly UserData As String = Path.Combine(Root, "Hyper-V")
    Private ReadOnly mSaved As String

    Public Sub New()
        Directory.CreateDirectory(mGlob.CommonAppDataPath)
        mSaved = If(File.Exists(mGlob.ConfigurationFilePath), File.ReadAllText(mGlob.ConfigurationFilePath), Nothing)
        Directory.CreateDirectory(UserData)
        Write(Root)
    End Sub

    Public Sub Write(ByVal dataPath As String)
        File.WriteAllText(mGlob.ConfigurationFilePath, "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & dataPath & "</CommonAppDataPath></Configuration>")
    End Sub

    Public Function Remove() As String
        File.Delete(mGlob.ConfigurationFilePath)
        Return mGlob.ConfigurationFilePath
    End Function

    Public ReadOnly Property Log As String
        Get
            Dim file As String = Path.Combine(UserData, "ARKWEHyperVErrorLog.Log")
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), String.Empty)
        End Get
    End Property

    ''' <summary>An Access database (the ADODB stand-in's file) in the data folder.</summary>
    Public Function NewDatabase(ByVal name As String, ByVal ParamArray statements() As String) As String
        Dim file As String = Path.Combine(UserData, name)
        CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file)
        For Each sql As String In statements
            cn.Execute(sql)
        Next
        cn.Close()
        Return file
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mSaved IsNot Nothing Then File.WriteAllText(mGlob.ConfigurationFilePath, mSaved) Else File.Delete(mGlob.ConfigurationFilePath)
        ADConnectionManager.BackEndDatabase = 0
        Directory.Delete(Root, True)
    End Sub
End Class
