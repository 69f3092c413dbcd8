Imports Hyper_V_Suite_Common

''' <summary>
''' A fresh folder as the report databases' path (DataHandler.GStr_Path) and the product's data
''' folder (logs), with a DataHandler pointing at it.
''' </summary>
Public Class ReportFolder
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "HyperVAnalyzerTests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Handler As New DataHandler()

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "Hyper-V"))
        mGlob.CommonAppDataPath = Folder
        ARKWECommon.mGlob.CommonAppDataPath = Folder
        File.WriteAllText(Path.Combine(Folder, "ARKWEConfiguration.xml"), "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & Folder & "</CommonAppDataPath></Configuration>")
        Handler.GStr_Path = Folder & Path.DirectorySeparatorChar
        Handler.GStr_Domain = "WORKGROUP"
    End Sub

    ''' <summary>The rows of a query on one of the folder's databases, column name to text.</summary>
    Public Function Rows(ByVal database As String, ByVal sql As String) As List(Of Dictionary(Of String, String))
        Dim result As New List(Of Dictionary(Of String, String))
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & database)
        Dim rs As Object = cn.Execute(sql)
        Do While Not rs.EOF
            Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 0 To rs.Fields.Count - 1
                row(rs.Fields(i).Name) = If(IsDBNull(rs.Fields(i).Value), "", CStr(rs.Fields(i).Value))
            Next
            result.Add(row)
            rs.MoveNext()
        Loop
        rs.Close()
        cn.Close()
        Return result
    End Function

    Public Sub Execute(ByVal database As String, ByVal sql As String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & database)
        cn.Execute(sql, , 128)
        cn.Close()
    End Sub

    Public ReadOnly Property Log As String
        Get
            Dim logFile As String = Path.Combine(Folder, "Hyper-V", "ARKWEHyperVErrorLog.Log")
            If Not File.Exists(logFile) Then Return String.Empty
            Using reader As New StreamReader(New FileStream(logFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                Return reader.ReadToEnd()
            End Using
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
