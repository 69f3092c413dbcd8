' Ignores its input and returns a new opaque SolidColorBrush of random colour on each evaluation,
' so separately bound elements tend to get different fills.
Imports System.Windows.Data
Imports System.Windows
Imports System.Windows.Media


Public Class ConvertToBrush
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, _
            ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Each call seeds a fresh Random from the current millisecond.
        Dim R As Random = New Random(DateTime.Now.Millisecond)
        ' The 1 ms pause makes back-to-back calls likely to see a different seed and so a
        ' different colour.
        System.Threading.Thread.Sleep(1)
        ' Next(255) yields 0 to 254, so no channel reaches full intensity.
        Dim Color As Color = Color.FromArgb(255, CByte(R.Next(255)), CByte(R.Next(255)), CByte(R.Next(255)))
        Dim br As New SolidColorBrush(Color)
        Return br
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, _
                 ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
