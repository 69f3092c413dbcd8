''' <summary>
''' A fresh data folder for one test (DataHandler.GStr_Path points at it, and so does the product's
''' configuration, where the error log is kept), and a way to read back what the engine wrote into
''' its Access files through the ADODB stand-in.
''' </summary>
Public Class TestFolder
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "WelraTorTests-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
    Private ReadOnly mSaved As String

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "ARKWE 9.x"))
        Directory.CreateDirectory(ARKWECommon.mGlob.CommonAppDataPath)
        mSaved = If(File.Exists(ARKWECommon.mGlob.ConfigurationFilePath), File.ReadAllText(ARKWECommon.mGlob.ConfigurationFilePath), Nothing)
        File.WriteAllText(ARKWECommon.mGlob.ConfigurationFilePath, "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & Root & "</CommonAppDataPath></Configuration>")
        ARKWECommon.mGlob.RefreshConfigurationData()
    End Sub

    Public ReadOnly Property Log As String
        Get
            Dim file As String = Path.Combine(Root, "ARKWE 9.x", "ARKWEErrorLog.Log")
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), String.Empty)
        End Get
    End Property

    Public Shared Function Scalar(ByVal database As String, ByVal sql As String) As Object
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & database)
        Try
            Dim rs As Object = cn.Execute(sql)
            Scalar = If(rs.EOF, Nothing, rs.Fields(0).Value)
            rs.Close()
        Finally
            cn.Close()
        End Try
    End Function

    Public Shared Sub Execute(ByVal database As String, ByVal ParamArray statements() As String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & database)
        For Each sql As String In statements
            cn.Execute(sql)
        Next
        cn.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mSaved IsNot Nothing Then File.WriteAllText(ARKWECommon.mGlob.ConfigurationFilePath, mSaved) Else File.Delete(ARKWECommon.mGlob.ConfigurationFilePath)
        ARKWECommon.mGlob.RefreshConfigurationData()
        Directory.Delete(Root, True)
    End Sub
End Class
