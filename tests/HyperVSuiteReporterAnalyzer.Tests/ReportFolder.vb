Imports Hyper_V_Suite_Common

''' <summary>
''' A fresh folder as the report databases' path (DataHandler.GStr_Path) and the product's data
''' folder (logs), with a DataHandler pointing at it, and the report manager of a resource as the
''' scheduled run (017) creates it.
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
        Handler.GStr_Path = Folder & "\"
        Handler.GStr_Domain = "WORKGROUP"
    End Sub

    ''' <summary>Selects a report (resource, tab) of one host, one VM (of the host) or the domain (both Nothing).</summary>
    Public Function Report(ByVal resource As String, ByVal tab As String, Optional ByVal host As String = Nothing, Optional ByVal vm As String = Nothing) As Object
        mVariables.IS_RESOURCE_VM = vm IsNot Nothing
        mVariables.IS_RESOURCE_HOST = host IsNot Nothing AndAlso vm Is Nothing
        mVariables.IS_RESOURCE_DOMAIN = host Is Nothing AndAlso vm Is Nothing
        Handler.GStr_Resource = resource
        Handler.GStr_Tab = tab
        Handler.GStr_Host = host
        Handler.Gstr_VM = vm
        Dim manager As Object = Nothing
        Select Case resource
            Case "Summary" : manager = New VMSummaryInfo()
            Case "CurrentStatus" : manager = New VMCurrentStatusInfo()
            Case "Memory" : manager = New VMMemoryStatusInfo()
            Case "Networking" : manager = New VMNetworkingStatusInfo()
            Case "Processor" : manager = New VMProcessorInfo()
            Case "HardDisk" : manager = New VMHardDiskInfo()
            Case "IntegrationServices" : manager = New VMIntegerationServicesInfo()
            Case "DVDDrive" : manager = New VMDVDDriveInfo()
            Case "Replication" : manager = New VMReplicationStatusInfo()
            Case "Snapshots" : manager = New VMSnapshotsInfo()
            Case "VMSettings" : manager = New VMSettingsInfo()
        End Select
        manager.GObj_DataHandler = Handler
        Return manager
    End Function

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

    Public Sub Execute(ByVal database As String, ByVal ParamArray statements() As String)
        Dim cn As Object = CreateObject("ADODB.Connection")
        cn.Open("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & database)
        For Each sql As String In statements
            cn.Execute(sql, , 128)
        Next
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
