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

    ''' <summary>A report database (an Access file, here the ADODB stand-in's) under Root, with the
    ''' status and error tables every report database has and the given statements run.</summary>
    Public Function NewDatabase(ByVal name As String, ByVal ParamArray statements() As String) As String
        Dim file As String = Path.Combine(Root, name)
        CreateObject("ADOX.Catalog").Create("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file)
        Execute(file, "Create Table [tblError]  (Src Text(255), ReportName Text(255), ErrorNumber Long, ErrorItemName Text(255), ErrorMessage Memo)",
                "Create Table [tblStatus] (Src Text(255), ReportName Text(255), ReportStatus Text(2),[ReportDate] Text(100))")
        Execute(file, statements)
        Return file
    End Function

    Public Shared Sub Execute(ByVal database As String, ByVal ParamArray statements() As String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & database)
        For Each sql As String In statements
            cn.Execute(sql, , 128)
        Next
        cn.Close()
    End Sub

    ''' <summary>The rows of a query, each as its fields' text joined with "|".</summary>
    Public Shared Function Rows(ByVal database As String, ByVal sql As String) As List(Of String)
        Dim result As New List(Of String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & database)
        Dim rs As Object = cn.Execute(sql)
        Do While Not rs.EOF
            Dim fields As New List(Of String)
            For i As Integer = 0 To rs.Fields.Count - 1
                fields.Add(If(IsDBNull(rs.Fields(i).Value), "", CStr(rs.Fields(i).Value)))
            Next
            result.Add(String.Join("|", fields))
            rs.MoveNext()
        Loop
        rs.Close()
        cn.Close()
        Return result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mSaved IsNot Nothing Then File.WriteAllText(mGlob.ConfigurationFilePath, mSaved) Else File.Delete(mGlob.ConfigurationFilePath)
        mGlob.RefreshConfigurationData()
        Directory.Delete(Root, True)
    End Sub
End Class
