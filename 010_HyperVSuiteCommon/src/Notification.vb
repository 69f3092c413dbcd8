' Gives subclasses a single call that raises PropertyChanged for a named property, so data
' bindings refresh.
Imports System.ComponentModel
Public Class Notification
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Omitting the name sends Nothing, which tells listeners that every property changed.
    ''' </summary>
    Public Sub OnPropertyChanged(Optional ByVal [property] As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs([property]))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
