Imports System.Reflection

''' <summary>
''' Points the product's data folder (the configuration's CommonAppDataPath) and the Task Scheduler
''' stand-in's task folder at a fresh temporary folder for one test, starts the reporter's data as
''' ARKWEControl's InitializeARKWE does after its licence check (MainModule.Initialize, the
''' settings and schedule stores), and puts the old configuration back.
''' </summary>
Public Class DataFolder
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ReportSelectionTests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly UserData As String = Path.Combine(Root, "ARKWE 9.x")
    Public ReadOnly Tasks As String = Path.Combine(Root, "Tasks")
    Private ReadOnly mSaved As String

    Public Sub New()
        Directory.CreateDirectory(ARKWECommon.mGlob.CommonAppDataPath)
        mSaved = If(File.Exists(ARKWECommon.mGlob.ConfigurationFilePath), File.ReadAllText(ARKWECommon.mGlob.ConfigurationFilePath), Nothing)
        Directory.CreateDirectory(Path.Combine(UserData, "Settings"))
        Directory.CreateDirectory(Tasks)
        Environment.SetEnvironmentVariable("TASKSCHEDULER_DIR", Tasks)
        File.WriteAllText(ARKWECommon.mGlob.ConfigurationFilePath, "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & Root & "</CommonAppDataPath></Configuration>")
        ARKWECommon.mGlob.RefreshConfigurationData()
        ARKWECommon.ADConnectionManager.BackEndDatabase = 0
        MainModule.Initialize()
        MainModule.GObj_DataHandler.CheckDb("Schedule")
        MainModule.GObj_DataHandler.CheckDb("TempScheduleInfo")
    End Sub

    Public ReadOnly Property Log As String
        Get
            Dim file As String = Path.Combine(UserData, "ARKWEErrorLog.Log")
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), String.Empty)
        End Get
    End Property

    ''' <summary>Runs act on the open form of type T once it is loaded and active (a modal loop keeps ticking).</summary>
    Public Shared Sub WhenOpen(Of T As Form)(ByVal act As Action(Of T))
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each form As Form In Application.OpenForms
                                       If TypeOf form Is T AndAlso form Is Form.ActiveForm Then
                                           timer.Stop()
                                           act(DirectCast(form, T))
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
    End Sub

    Public Shared Function [Get](ByVal target As Object, ByVal name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(target)
    End Function

    Public Shared Sub [Set](ByVal target As Object, ByVal name As String, ByVal value As Object)
        target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(target, value)
    End Sub

    Public Shared Function Invoke(ByVal target As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(target, args)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mSaved IsNot Nothing Then File.WriteAllText(ARKWECommon.mGlob.ConfigurationFilePath, mSaved) Else File.Delete(ARKWECommon.mGlob.ConfigurationFilePath)
        ARKWECommon.mGlob.RefreshConfigurationData()
        Directory.Delete(Root, True)
    End Sub
End Class
