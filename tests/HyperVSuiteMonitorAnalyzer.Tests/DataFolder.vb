Imports Hyper_V_Suite_Common

''' <summary>
''' The suite's data folder (ARKWEConfiguration.xml naming it) in a fresh temporary folder, with
''' the Access back end: the monitor's files (the ADODB stand-in's) are made there as the analyzer
''' makes them.
''' </summary>
Public Class DataFolder
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "HyperVMonitorTests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Handler As New DataHandler

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Root, "Hyper-V"))
        mGlob.CommonAppDataPath = Root
        ARKWECommon.mGlob.CommonAppDataPath = Root
        File.WriteAllText(Path.Combine(Root, "ARKWEConfiguration.xml"), "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & Root & "</CommonAppDataPath></Configuration>")
        ADConnectionManager.BackEndDatabase = 0
        Handler.GStr_Path = mGlob.CurrentPath("", True)
    End Sub

    ''' <summary>The analyzer's file of a resource (made by DataHandler.CheckDb) for a task.</summary>
    Public Function Database(ByVal resource As String, Optional ByVal task As String = "") As String
        Handler.Gstr_TaskName = task
        Handler.CheckDb(resource)
        Return Handler.DbName(resource)
    End Function

    Public Sub Execute(ByVal file As String, ByVal ParamArray statements() As String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file)
        For Each sql As String In statements
            cn.Execute(sql)
        Next
        cn.Close()
    End Sub

    ''' <summary>The rows of a query, one dictionary (column name to text) a row.</summary>
    Public Function Rows(ByVal file As String, ByVal sql As String) As List(Of Dictionary(Of String, String))
        Dim result As New List(Of Dictionary(Of String, String))
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file)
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

    Public Sub Dispose() Implements IDisposable.Dispose
        ADConnectionManager.BackEndDatabase = 0
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
