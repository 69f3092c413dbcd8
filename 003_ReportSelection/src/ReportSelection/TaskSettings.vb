Namespace ReportSelection
    ''' <summary>
    ''' A scheduled export task as DomainTreeBuilder moves it between the Schedule and
    ''' TempScheduleInfo databases.
    ''' </summary>
    Public Class TaskSettings
    End Class

    ''' <summary>
    ''' The task the Power Export wizard creates or edits (gTaskSettings).
    ''' </summary>
    Public Class ExportTaskSettings
        Inherits TaskSettings
    End Class

    ''' <summary>
    ''' The account a scheduled task runs as.
    ''' </summary>
    Public Class CredentialInfo
    End Class

    ''' <summary>
    ''' The schedule of a task (type, interval, days, months, start and end, repetition) as the
    ''' schedule pages and AdvancedScheduleForm/MonthSelectionForm fill it.
    ''' </summary>
    Public Class ScheduleSettings
        Inherits CredentialInfo
    End Class

    ''' <summary>
    ''' A saved search (PowerSearch.dat) as LoadSavedSearchReports lists it.
    ''' </summary>
    Public Class PowerSearchInfo
        Public SearchName As String
        Public SearchDescription As String
        Public SearchType As String
    End Class
End Namespace
