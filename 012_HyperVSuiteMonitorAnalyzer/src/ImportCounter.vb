' Wraps an import of performance counter data from log files into the database. Callers set the
' host, credentials, collector names, log file list and a DataHandler through the properties, then
' call Collect. Collect points the shared handler at the host and current path, looks up the
' database names, copies the settings onto a Hyper_V_Suite_Monitor_DataCom.ImportCounter and runs
' its CollectData. The handler must be assigned before Collect is called.
Imports Microsoft.Win32
Imports System.IO
#Region "Import Counter"
Public Class ImportCounter
#Region "Class Members"
    Private Const MODULE_NAME As String = "Import Performance Data Collector"

    Private mstrHostName As String
    Private mstrUserName As String
    Private mstrPassword As String
    Private mstrDataCollector As String
    Private mstrDataCollectorSet As String
    Private mlstLogFiles As List(Of String)
    ''' <summary>
    ''' Reached only through the write-only GObj_DataHandler property; Collect writes its host and
    ''' path and asks it for database names.
    ''' </summary>
    Private Mobj_DataHandler As DataHandler

#End Region

#Region "Class Interface"

    Public Property HostName() As String
        Get
            Return mstrHostName
        End Get
        Set(ByVal value As String)
            mstrHostName = value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return mstrUserName
        End Get
        Set(ByVal value As String)
            mstrUserName = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return mstrPassword
        End Get
        Set(ByVal value As String)
            mstrPassword = value
        End Set
    End Property

    Public Property DataCollector() As String
        Get
            Return mstrDataCollector
        End Get
        Set(ByVal value As String)
            mstrDataCollector = value
        End Set
    End Property

    Public Property DataCollectorSet() As String
        Get
            Return mstrDataCollectorSet
        End Get
        Set(ByVal value As String)
            mstrDataCollectorSet = value
        End Set
    End Property

    Public Property LogFiles() As List(Of String)
        Get
            Return mlstLogFiles
        End Get
        Set(ByVal value As List(Of String))
            mlstLogFiles = value
        End Set
    End Property

    ''' <summary>
    ''' The Object value is converted to DataHandler when it is assigned, so a value of another type
    ''' fails here rather than inside Collect.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler() As Object
        Set(ByVal value As Object)
            Mobj_DataHandler = value
        End Set
    End Property

    ' This method export data from log files to database
    Public Function Collect() As Boolean
        ' Import counter from a log file and export data to database
        Dim objCounter As Hyper_V_Suite_Monitor_DataCom.ImportCounter
        Dim strPerfDBName As String = ""
        Dim strCollectorDBName As String = ""

        ' Any error from the handler setup, the name lookups or the import ends in the
        ' Catch, which returns False; nothing is rethrown or logged.
        Try
            objCounter = New Hyper_V_Suite_Monitor_DataCom.ImportCounter

            ' If GObj_DataHandler was never set, this member access on Nothing throws, and the
            ' Catch turns that into a False result.
            With Mobj_DataHandler
                .GStr_Host = HostName
                .GStr_Path = Hyper_V_Suite_Common.mGlob.CurrentPath("", True)
                ' Get database names
                strPerfDBName = IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, _
                                    Mobj_DataHandler.DbName("PerformanceReports"), Mobj_DataHandler.SingleSQLDbName("PerformanceReports"))
                ' IIf evaluates both of its branches, so DbName and SingleSQLDbName are both
                ' called whatever BackEndDatabase holds; only a value of 0 keeps the DbName
                ' result. A failure in either call makes Collect return False.
                strCollectorDBName = IIf(Hyper_V_Suite_Common.ADConnectionManager.BackEndDatabase = 0, _
                                    Mobj_DataHandler.DbName("DataCollector"), Mobj_DataHandler.SingleSQLDbName("DataCollector"))
            End With

            ' Assign required parameters
            objCounter.HostName = HostName
            ' Values are passed on exactly as stored, so any property never set arrives as
            ' Nothing.
            objCounter.UserName = UserName
            objCounter.Password = Password
            objCounter.LogFiles = LogFiles
            objCounter.DataCollector = DataCollector
            objCounter.DataCollectorSet = DataCollectorSet

            ' Import counter from a log file and export data to database
            objCounter.CollectData()
            ' True means only that CollectData returned without throwing.
            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function
#End Region
End Class
#End Region
