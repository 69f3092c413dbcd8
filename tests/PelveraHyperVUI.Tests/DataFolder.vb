''' <summary>
''' Points the suite's data folder (ARKWEConfiguration.xml in the common application data folder)
''' at a fresh temporary folder for a test, and puts the old configuration back afterwards.
''' </summary>
Public Class DataFolder
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "PelveraHyperVUITests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly UserData As String = Path.Combine(Root, "Hyper-V")
    Private ReadOnly mSaved As String

    Public Sub New()
        Directory.CreateDirectory(mGlob.CommonAppDataPath)
        mSaved = If(File.Exists(mGlob.ConfigurationFilePath), File.ReadAllText(mGlob.ConfigurationFilePath), Nothing)
        Directory.CreateDirectory(UserData)
        File.WriteAllText(mGlob.ConfigurationFilePath, "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & Root & "</CommonAppDataPath></Configuration>")
    End Sub

    ''' <summary>An Access database (the ADODB stand-in's file) in the data folder.</summary>
    Public Function NewDatabase(ByVal name As String, ByVal ParamArray statements() As String) As String
        Dim file As String = Path.Combine(UserData, name)
        CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file)
        Execute(file, statements)
        Return file
    End Function

    Public Sub Execute(ByVal file As String, ByVal ParamArray statements() As String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file)
        For Each sql As String In statements
            cn.Execute(sql)
        Next
        cn.Close()
    End Sub

    Public Function Column(ByVal file As String, ByVal sql As String) As List(Of String)
        Dim values As New List(Of String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file)
        Dim rs As Object = cn.Execute(sql)
        Do Until rs.EOF
            values.Add(CStr(rs.Fields(0).Value))
            rs.MoveNext()
        Loop
        cn.Close()
        Return values
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mSaved IsNot Nothing Then File.WriteAllText(mGlob.ConfigurationFilePath, mSaved) Else File.Delete(mGlob.ConfigurationFilePath)
        ADConnectionManager.BackEndDatabase = 0
        Directory.Delete(Root, True)
    End Sub
End Class
