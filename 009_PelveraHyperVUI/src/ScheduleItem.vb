' Holds one displayable schedule row as WPF dependency properties, so bound views read and update
' the same values. Each CLR property only forwards to GetValue or SetValue on its registered
' field, so code that calls SetValue directly and code that uses the wrappers stay in step. As a
' DependencyObject, an instance belongs to the thread that created it.
Imports System.Windows
Imports System.Windows.Media

Public Class ScheduleItem
    Inherits DependencyObject

    ''' <summary>
    ''' Registered without metadata, so an unset property reads as Nothing. The name given to
    ''' Register must match the wrapper property's name for bindings to find it.
    ''' </summary>
    Public Shared ReadOnly _TaskName As DependencyProperty = DependencyProperty.Register("TaskName", GetType(String), GetType(ScheduleItem))
    Public Shared ReadOnly _Runas As DependencyProperty = DependencyProperty.Register("Runas", GetType(String), GetType(ScheduleItem))
    Public Shared ReadOnly _Schedule As DependencyProperty = DependencyProperty.Register("Schedule", GetType(String), GetType(ScheduleItem))
    Public Shared ReadOnly _ExportedFiles As DependencyProperty = DependencyProperty.Register("ExportedFiles", GetType(String), GetType(ScheduleItem))
    Public Shared ReadOnly _forecolor As DependencyProperty = DependencyProperty.Register("ForeColor", GetType(SolidColorBrush), GetType(ScheduleItem))

    Public Property TaskName() As String
        Get
            Return GetValue(_TaskName)
        End Get
        Set(ByVal value As String)
            SetValue(_TaskName, value)
        End Set
    End Property

    Public Property Runas() As String
        Get
            Return GetValue(_Runas)
        End Get
        Set(ByVal value As String)
            SetValue(_Runas, value)
        End Set
    End Property

    Public Property Schedule() As String
        Get
            Return CStr(GetValue(_Schedule))
        End Get
        Set(ByVal value As String)
            SetValue(_Schedule, value)
        End Set
    End Property

    Public Property ExportedFiles() As String
        Get
            Return CStr(GetValue(_ExportedFiles))
        End Get
        Set(ByVal value As String)
            SetValue(_ExportedFiles, value)
        End Set
    End Property

    Public Property ForeColor() As SolidColorBrush
        Get
            Return GetValue(_forecolor)
        End Get
        Set(ByVal value As SolidColorBrush)
            SetValue(_forecolor, value)
        End Set
    End Property
End Class
