' Turns a ContentPresenter into a Thickness whose right margin is the negative of the presenter's
' rendered height, so a bound element can overhang to the right by that amount; conversion only
' runs one way.
Imports System.Windows.Data
Imports System.Windows
Imports System.Windows.Controls

Public Class ContentToMarginConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim cp As ContentPresenter = DirectCast(value, ContentPresenter)
        ' A presenter 20 units high gives Thickness(0, 0, -20, 0); before layout ActualHeight is
        ' 0, so the margin is zero.
        Dim margin As New Thickness(0, 0, -cp.ActualHeight, 0)
        Return margin
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
