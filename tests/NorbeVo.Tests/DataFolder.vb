''' <summary>
''' Points the product's data folder (the configuration's CommonAppDataPath: the profile stores,
''' the report Access files and the error log) at a fresh temporary folder for one test, creates
''' the schedule stores there as the host program does, and puts the old configuration back.
''' </summary>
Public Class DataFolder
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "NorbeVoTests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly UserData As String = Path.Combine(Root, "ARKWE 9.x")
    Private ReadOnly mSaved As String

    Public Sub New()
        Directory.CreateDirectory(ARKWECommon.mGlob.CommonAppDataPath)
        mSaved = If(File.Exists(ARKWECommon.mGlob.ConfigurationFilePath), File.ReadAllText(ARKWECommon.mGlob.ConfigurationFilePath), Nothing)
        Directory.CreateDirectory(UserData)
        File.WriteAllText(ARKWECommon.mGlob.ConfigurationFilePath, "<?xml version=""1.0""?><Configuration><CommonAppDataPath>" & Root & "</CommonAppDataPath></Configuration>")
        ARKWECommon.mGlob.RefreshConfigurationData()
        Dim handler As New WelraTor.DataHandler With {.GStr_Path = UserData & "\"}
        handler.CheckDb("Schedule")
        handler.CheckDb("TempScheduleInfo")
    End Sub

    Public ReadOnly Property Log As String
        Get
            Dim file As String = Path.Combine(UserData, "ARKWEErrorLog.Log")
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Runs act on the open form of type T once it is loaded and active (a modal loop keeps ticking)
    ''' and, when given, ready says the step the test waits for has run: under Mono a form can be
    ''' the active form before its Activated handler has run.
    ''' </summary>
    Public Shared Sub WhenOpen(Of T As Form)(ByVal act As Action(Of T), Optional ByVal ready As Func(Of Boolean) = Nothing)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each form As Form In Application.OpenForms
                                       If TypeOf form Is T AndAlso form Is Form.ActiveForm AndAlso (ready Is Nothing OrElse ready()) Then
                                           timer.Stop()
                                           act(DirectCast(form, T))
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If mSaved IsNot Nothing Then File.WriteAllText(ARKWECommon.mGlob.ConfigurationFilePath, mSaved) Else File.Delete(ARKWECommon.mGlob.ConfigurationFilePath)
        ARKWECommon.mGlob.RefreshConfigurationData()
        Directory.Delete(Root, True)
    End Sub
End Class
