' Wraps one report-data collection call behind a COM-visible object. Callers fill the public
' properties with the host, VM, counters, task name and host/VM collections, then call Collect.
' Collect resolves two database names through the data handler and copies every setting onto a
' Hyper_V_Suite_Monitor_DataCom.PerformanceReport. It then runs that object's CollectData and
' copies the resulting Valuelist and CounterInstance back onto this object. GObj_DataHandler must
' be assigned before Collect; otherwise the first access to the handler throws and Collect returns
' False.
Imports System.Data.SqlClient
Imports Hyper_V_Suite_Common
<System.Runtime.InteropServices.ProgId("PerformanceReports_NET.PerformanceReports")> Public Class PerformanceReport
    Const MODULE_NAME As String = "PerformanceReports"
    ''' <summary>
    ''' Set by Collect from the data-layer result; it keeps its previous contents if Collect fails
    ''' before that copy.
    ''' </summary>
    Private _valuelist As List(Of KeyValuePair(Of String, Double))
    Private mstrHostName As String
    Private mstrVMName As String
    Private blnFromVM As Boolean
    Private _Counters As Dictionary(Of String, String)
    Private _CounterInstance As List(Of CounterInstance)
    Private _TaskName As String
    Private Mobj_DataHandler As DataHandler
    Private _lstHost As List(Of PerformanceCollection)
    Private _lstVM As List(Of PerformanceCollection)
    Private _lstReport As Dictionary(Of String, String)
    Private _SelectedCounterCategory As String

    Public Property lstReport() As Dictionary(Of String, String)
        Get
            Return _lstReport
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            _lstReport = value
        End Set
    End Property
    ''' <summary>
    ''' Declared without a type, so the setter takes Object and converts the value to DataHandler at
    ''' run time when it is stored.
    ''' </summary>
    Public WriteOnly Property GObj_DataHandler()
        Set(ByVal value)
            Mobj_DataHandler = value
        End Set
    End Property
    Public Property Valuelist() As List(Of KeyValuePair(Of String, Double))
        Get
            Return _valuelist
        End Get
        Set(ByVal value As List(Of KeyValuePair(Of String, Double)))
            _valuelist = value
        End Set
    End Property
    Public Property HostName() As String
        Get
            Return mstrHostName
        End Get
        Set(ByVal value As String)
            mstrHostName = value
        End Set
    End Property
    Public Property VMName() As String
        Get
            Return mstrVMName
        End Get
        Set(ByVal value As String)
            mstrVMName = value
        End Set
    End Property
    Public Property ISFromVM() As Boolean
        Get
            Return blnFromVM
        End Get
        Set(ByVal value As Boolean)
            blnFromVM = value
        End Set
    End Property
    Public Property Counters() As Dictionary(Of String, String)
        Get
            Return _Counters
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            _Counters = value
        End Set
    End Property
    Public Property CounterInstance() As List(Of CounterInstance)
        Get
            Return _CounterInstance
        End Get
        Set(ByVal value As List(Of CounterInstance))
            _CounterInstance = value
        End Set
    End Property
    Public Property TaskName() As String
        Get
            Return _TaskName
        End Get
        Set(ByVal value As String)
            _TaskName = value
        End Set
    End Property
    Public Property lstHost() As List(Of PerformanceCollection)
        Get
            Return _lstHost
        End Get
        Set(ByVal value As List(Of PerformanceCollection))
            _lstHost = value
        End Set
    End Property
    Public Property lstVM() As List(Of PerformanceCollection)
        Get
            Return _lstVM
        End Get
        Set(ByVal value As List(Of PerformanceCollection))
            _lstVM = value
        End Set
    End Property
    Public Property SelectedCounterCategory() As String
        Get
            Return _SelectedCounterCategory
        End Get
        Set(ByVal value As String)
            _SelectedCounterCategory = value
        End Set
    End Property
    ''' <summary>
    ''' Returns True only when every step, including the data-layer CollectData, finishes without an
    ''' exception. The string and date arguments are passed to CollectData unchanged.
    ''' </summary>
    Public Function Collect(ByVal strReportName As String, ByVal strCompareField As String, ByVal strInstanceName As String, ByVal strReportType As String, ByVal StartDate As DateTime, ByVal EndDate As DateTime) As Boolean
        Dim objDataCom As Hyper_V_Suite_Monitor_DataCom.PerformanceReport
        Dim DefDatabase As String = ""
        Dim Database As String = ""
        Try
            objDataCom = New Hyper_V_Suite_Monitor_DataCom.PerformanceReport
            ' Host, task and current path are written onto the shared handler and stay there after
            ' Collect returns, so any other user of the same handler sees them.
            With Mobj_DataHandler
                .GStr_Host = HostName
                .GstrTaskName = TaskName
                .GStr_Path = mGlob.CurrentPath("", True)
                ' BackEndDatabase 0 picks DbName and any other value picks SingleSQLDbName. IIf
                ' evaluates both calls every time and returns Object, which is converted to String
                ' on assignment.
                DefDatabase = IIf(ADConnectionManager.BackEndDatabase = 0, Mobj_DataHandler.DbName(MODULE_NAME), Mobj_DataHandler.SingleSQLDbName(MODULE_NAME))
                ' The same backend choice, made for the DataCollector database; CollectData
                ' receives it after the report's own database.
                Database = IIf(ADConnectionManager.BackEndDatabase = 0, Mobj_DataHandler.DbName("DataCollector"), Mobj_DataHandler.SingleSQLDbName("DataCollector"))
            End With
            objDataCom.HostName = HostName
            objDataCom.VMName = VMName
            objDataCom.ISFromVM = ISFromVM
            objDataCom.Counters = Counters
            objDataCom.CounterInstance = CounterInstance
            objDataCom.TaskName = TaskName
            objDataCom.lstHost = lstHost
            objDataCom.lstVM = lstVM
            objDataCom.lstReport = lstReport
            objDataCom.SelectedCounterCategory = SelectedCounterCategory
            objDataCom.CollectData(strReportName, strCompareField, strInstanceName, strReportType, DefDatabase, Database, StartDate, EndDate)
            ' Results come back only through these two properties, and CounterInstance is replaced
            ' by whatever the data-layer object holds after collection.
            Valuelist = objDataCom.Valuelist
            CounterInstance = objDataCom.CounterInstance
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
