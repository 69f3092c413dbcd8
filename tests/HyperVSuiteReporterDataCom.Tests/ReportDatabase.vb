''' <summary>
''' A report database of one category as 015's DataHandler lays it out (CheckDb; an Access file,
''' here the ADODB stand-in's SQLite file) in a fresh folder, the file the collectors write.
''' </summary>
Public Class ReportDatabase
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "HyperVDataComTests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly File As String

    Public Sub New(ByVal category As String)
        Directory.CreateDirectory(Path.Combine(Folder, "Hyper-V"))
        ' The product's data folder (logs) is this folder too.
        Hyper_V_Suite_Common.mGlob.CommonAppDataPath = Folder
        ARKWECommon.mGlob.CommonAppDataPath = Folder
        IO.File.WriteAllText(Path.Combine(Folder, "ARKWEConfiguration.xml"), "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & Folder & "</CommonAppDataPath></Configuration>")
        Dim handler As New Hyper_V_Suite_Reporter_Analyzer.DataHandler()
        handler.GStr_Path = Folder & "\"
        handler.CheckDb(category)
        File = handler.DbName(category)
    End Sub

    Private Function Open() As Object
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Provider = "Microsoft.Jet.OLEDB.4.0"
        cn.Open(File)
        Return cn
    End Function

    ''' <summary>The rows of a query, one dictionary (column name to text) a row.</summary>
    Public Function Rows(ByVal sql As String) As List(Of Dictionary(Of String, String))
        Dim result As New List(Of Dictionary(Of String, String))
        Dim cn As Object = Open()
        Dim rs As Object = cn.Execute(sql)
        Do While Not rs.EOF
            Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To rs.Fields.Count - 1
                row(rs.Fields(i).Name) = If(IsDBNull(rs.Fields(i).Value) OrElse rs.Fields(i).Value Is Nothing, "", CStr(rs.Fields(i).Value))
            Next
            result.Add(row)
            rs.MoveNext()
        Loop
        rs.Close()
        cn.Close()
        Return result
    End Function

    Public Sub Execute(ByVal sql As String)
        Dim cn As Object = Open()
        cn.Execute(sql, , 128)
        cn.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
